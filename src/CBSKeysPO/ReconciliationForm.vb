' Imports a tilde-separated load report into the SQL Server table post.dbo.IY so it can be
' compared with the DP rows already in the database. ImportRecon first checks that DP exists and
' holds rows. It then creates IY when it is missing and decides whether rows already in IY are
' cleared or kept. Next it reads only the header line to pick one of three column layouts,
' bulk-loads the file into a freshly recreated staging table IYtemp, and copies the rows into IY.
' Finally it checks that the row counts agree and assigns a scheme code from each product. The
' form-level flags _skipCompare and _useAltCompare carry the answers to the earlier prompts into
' the later checks and decide which scheme rules apply.
Imports System.Data.DataTable
Imports System.Data.SqlClient
Imports System.DBNull
Imports System.IO
Imports CBSKeys_PO.pSort
Imports CBSKeys_PO.pShare

Partial Public Class ReconciliationForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs on the UI thread from start to end. Me.Cursor is set back to the default only just
    ''' before the skipped-records message. The End statements in this method stop the whole
    ''' application, not just this method.
    ''' </summary>
    Private Sub ImportRecon()
        Me.Cursor = Cursors.WaitCursor
        Dim pg As pgWheel
        Dim ILRcount As Integer = 0
        Dim ILRTcount As Integer = 0
        Dim txt As String
        ' _skipCompare starts empty on every call. The branches below set it to "Y" when IY holds
        ' no discontinue rows, when the dialog is cancelled or when the file is rejected.
        _skipCompare = ""
        ' OBJECT_ID returns NULL for a missing table, so the count is 0 and the method stops
        ' before anything in the database changes.
        If (Churn.FetchValue("SELECT count(*) FROM sysobjects WHERE id = OBJECT_ID(N'post.[dbo].[DP]') AND type in (N'U')") = 0) Then
            MsgBox("Data not available from PO", MsgBoxStyle.Critical, "CBS Migration Keys - DMCC ")
            Exit Sub
        End If
        ' Reached only when DP exists. An empty DP leaves nothing to reconcile against, so the
        ' user is sent to the import option first.
        If (Churn.FetchValue("select count(*) from dp") = 0) Then
            MsgBox("First import the DMCC file using Import key from PO option for this PO and then try this option", MsgBoxStyle.Critical, "CBS Migration Keys - DMCC ")
            Exit Sub
        End If
        ' The staging table is dropped on every run, so the CREATE TABLE for whichever layout the
        ' header selects cannot collide with a table left by an earlier import in another layout.
        Churn.ExecQry("IF  EXISTS (SELECT * FROM sysobjects WHERE id = OBJECT_ID(N'post.[dbo].[iytemp]') AND type in (N'U')) drop table [dbo].[iytemp]", "ReconTable", "(4)", 0)

        ' IY is created with typed columns (float, datetime, char(1)), while the later copy reads
        ' text from the all-varchar staging table and relies on SQL Server converting it on
        ' insert. Scheme_I is varchar(3), and every scheme code assigned at the end of the method
        ' fits in it.
        If (Churn.FetchValue("SELECT count(*) FROM sysobjects WHERE id = OBJECT_ID(N'post.[dbo].[IY]') AND type in (N'U')") = 0) Then
            txt = "CREATE TABLE [dbo].[IY]"
            txt &= "([SP] [varchar](255) NULL,[FAC] [varchar](12) NULL,"
            txt &= "[Product] [varchar](255) NULL,[BO_I] [varchar](255) NULL,"
            txt &= "	[Balance_I] [float] NULL,[UnpdInt_I] [float] NULL,"
            txt &= "[OpenDt_I] [datetime] NULL,[Name_I] [varchar](255) NULL,"
            txt &= "[Addrs_I] [varchar](255) NULL,[Pin_I] [varchar](255) NULL,"
            txt &= "[PAN_I] [varchar](255) NULL,[JC_I] [varchar](255) NULL,"
            txt &= "[Mode_I] [varchar](255) NULL,[Hold_I] [float] NULL,"
            txt &= "[Sign_I] [float] NULL,[NomNo_I] [varchar](255) NULL,"
            txt &= "[Status_I] [varchar](255) NULL,[Pledge_I] [varchar](255) NULL,"
            txt &= "[ChqBk_I] [varchar](255) NULL,[UnChq_I] [varchar](255) NULL,"
            txt &= "[Discont_I] [char](1) NULL,[Dflt_I] [varchar](255) NULL,"
            txt &= "[SIAc_I] [varchar](255) NULL,[Hist_I] [varchar](255) NULL,"
            txt &= "[AgentID_I] [varchar](255) NULL,[LinkAC_I] [varchar](255) NULL,"
            txt &= "[DLT_I] [datetime] NULL,[DupCert_I] [varchar](255) NULL,"
            txt &= "[TDS_I] [varchar](255) NULL,[NomCnt_I] [float] NULL,"
            txt &= "[StChq_I] [varchar](255) NULL,[Man_El] [char](1) NULL,[cif_ID][varchar](12),[man_type1][varchar](3), [Scheme_I] [varchar](3) NULL,[sol_id] [varchar](8) NULL) ON [PRIMARY]"
            Churn.ExecQry(txt, "ReconTable", "1B", 0)
        Else
            ' Rows with a name come from a live load report. Answering No leaves IY untouched and
            ' ends the method.
            If (Churn.FetchValue("select count(*) from post.dbo.iy where name_I is not null") > 0) Then
                Dim res As MsgBoxResult = MsgBox("Migration report already imported" & vbCrLf & "Do you want to delete & import again?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "CBS Migration Keys - DMCC ")
                If res = MsgBoxResult.No Then Exit Sub
                ' Truncation removes every row, the nameless ones too, so the count of nameless
                ' rows just below is then 0.
                Churn.ExecQry("IF  EXISTS (SELECT * FROM sysobjects WHERE id = OBJECT_ID(N'post.[dbo].[IY]') AND type in (N'U')) truncate table  dbo.iy", "ReconTable", "(2)", 0)
            End If
            ' Nameless rows are treated as a discontinue load that was already imported. Yes
            ' empties IY and clears both flags. No keeps those rows and sets _useAltCompare, which
            ' later changes both how rows are counted and how scheme codes are assigned.
            If (Churn.FetchValue("select count(*) from post.dbo.iy where name_I is  null") > 0) Then
                Dim res As MsgBoxResult = MsgBox("Already Load Discontinue File is available. Kindly import Load Live File for Comparison" & vbCrLf & " or Click on delete to delete discontinue load file", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "CBS Migration Keys - DMCC ")
                If res = MsgBoxResult.Yes Then
                    Churn.ExecQry("truncate table  post.dbo.iy", "ReconTable", "(2)", 0)
                    _useAltCompare = ""
                    _skipCompare = ""
                Else
                    _useAltCompare = "Y"
                End If
            Else
                ' IY holds no discontinue rows, including when it was just truncated above, so the
                ' new file is checked for them below. A completed import clears the flag again.
                _skipCompare = "Y"
            End If
        End If
        ' A fresh pgWheel is created and its wait screen closed before the dialog opens. It is
        ' shown again only while the header line is read.
        pg = New pgWheel
        pg.CloseWaitScreen()
        ' Clearing the name first makes a cancelled dialog leave an empty string rather than the
        ' file chosen on an earlier call.
        ofD.FileName = ""
        ofD.ShowDialog()
        ' Paths must be shorter than 100 characters. Longer paths go to the message at the end of
        ' the method, which then stops the application.
        If Len(ofD.FileName) < 100 Then
            ' An empty file name means the dialog was cancelled. Nothing is imported, and
            ' _skipCompare is set to "Y".
            If ofD.FileName <> "" Then
                Dim li As Integer = 0
                Dim s As String
                Dim x As Array
                Dim i As Integer

                ' Only the header line is read here. The data rows are read later by SQL Server's
                ' BULK INSERT, which opens the file by the same path from the database server's
                ' side.
                Dim k As StreamReader = System.IO.File.OpenText(ofD.FileName)
                Try
                    pg.ShowWaitScreen("Importing Records from Load Report...")
                    ' ReadLine returns Nothing for an empty file, which leaves i at 0 so the file
                    ' is rejected.
                    s = k.ReadLine
                    If Not s Is Nothing Then
                        ' A header made of nothing but twenty commas is also rejected, with i left
                        ' at 0.
                        If s <> ",,,,,,,,,,,,,,,,,,,," Then
                            ' Apostrophes are removed and "~NA~" is collapsed to "~~" only in this
                            ' in-memory copy of the header, before it is split on "~". The file
                            ' itself is not changed.
                            s = s.Replace("'", "")
                            s = s.Replace("~NA~", "~~")
                            x = s.Split("~"c)

                            ' The first field must read SP_ACCOUNT_NUMBER in any letter case, and
                            ' the field count then selects the layout: 34, 35 or 36 fields. Any
                            ' other count, or any other first field, leaves i at 0.
                            If UCase(x(0)) = "SP_ACCOUNT_NUMBER" Then
                                If x.Length = 35 Then i = 35
                                If x.Length = 34 Then i = 34
                                If x.Length = 36 Then i = 36
                            End If
                        End If
                    End If
                Finally
                    ' The reader is disposed even when reading throws, so the file is not held
                    ' open during the bulk load.
                    If Not k Is Nothing Then k.Dispose()
                End Try
                ' The wait screen is closed before any message box below appears, the rejection
                ' message included.
                pg.CloseWaitScreen()
                ' A file that is no load report is not imported and nothing is compared, as when
                ' the dialog is cancelled.
                If i = 0 Then
                    MsgBox("The file chosen is not a load report", MsgBoxStyle.Critical, "CBS Migration Keys - DMCC ")
                    _skipCompare = "Y"
                    Exit Sub
                End If
                ' The 35-field layout has cif_ID, Scheme_I and man_type1 but no sol_id. All
                ' staging columns are varchar, so values stay text here and are converted only
                ' when copied into IY.
                If i = 35 Then
                    s = "CREATE TABLE post.[dbo].[IYtemp](" & _
                      "[SP] [varchar](255) NULL," & _
                      "[FAC] [varchar](255) NULL," & _
                      "	[Product] [varchar](255) NULL," & _
                      "	[BO_I] [varchar](255) NULL," & _
                       "[Balance_I] [varchar](255) NULL, " & _
                      "	[UnpdInt_I] [varchar](255) NULL," & _
                      "	[OpenDt_I] [varchar](255) NULL," & _
                      "	[Name_I] [varchar](255) NULL," & _
                      "[Addrs_I] [varchar](255) NULL," & _
                      "	[Pin_I] [varchar](255) NULL," & _
                      "	[PAN_I] [varchar](255) NULL," & _
                      "[JC_I] [varchar](255) NULL," & _
                      "[Mode_I] [varchar](255) NULL," & _
                      "	[Hold_I] [varchar](255) NULL," & _
                      "	[Sign_I] [varchar](255) NULL," & _
                      "	[NomNo_I] [varchar](255) NULL," & _
                      "[Status_I] [varchar](255) NULL," & _
                       "	[Pledge_I] [varchar](255) NULL," & _
                      "	[ChqBk_I] [varchar](255) NULL," & _
                      "	[UnChq_I] [varchar](255) NULL," & _
                      "[Discont_I] [varchar](255) NULL," & _
                      "	[Dflt_I] [varchar](255) NULL," & _
                      "	[SIAc_I] [varchar](255) NULL," & _
                      "	[Hist_I] [varchar](255) NULL," & _
                      "[AgentID_I] [varchar](255) NULL," & _
                      "	[LinkAC_I] [varchar](255) NULL," & _
                      "	[DLT_I] [varchar](255) NULL," & _
                      "	[DupCert_I] [varchar](255) NULL," & _
                      "[TDS_I] [varchar](255) NULL," & _
                      "	[NomCnt_I] [varchar](255) NULL," & _
                      "	[StChq_I] [varchar](255) NULL," & _
                      "	[Man_El] [varchar](255) NULL," & _
                      "[cif_ID][varchar](12)," & _
                      "[Scheme_I] [varchar](255) NULL," & _
                      "[man_type1][varchar](255)" & _
                       ") ON [PRIMARY]"
                    Churn.ExecQry(s, "ReconTable", "1C", 0)
                    ' The path is embedded in two levels of T-SQL literal: the one assigned to
                    ' @stmt, and inside @stmt the one given to BULK INSERT. Each apostrophe is
                    ' therefore written as four. For example, C:\a'b.txt becomes C:\a''''b.txt,
                    ' which SET reduces to C:\a''b.txt and BULK INSERT reads as C:\a'b.txt.
                    ' FIRSTROW = 2 skips the header checked above. char(10) is concatenated into
                    ' @stmt, so rows end at a line feed.
                    s = "DECLARE @stmt NVARCHAR(2000);" & _
                   "; SET @stmt = 'bulk insert dbo.iytemp from ''" & ofD.FileName.Replace("'", "''''") & "'' with " & _
                    "	(fieldterminator = ''~'',firstrow = 2,ROWTERMINATOR='''+char(10)+''')' exec sp_executesql @stmt;"
                    Churn.ExecQry(s, "ImportRecon", "BulkInsert1", 0)
                    ' With _skipCompare at "Y", IY held no discontinue rows. Staging rows that
                    ' have a name but no FAC are reported here, but the import still goes on.
                    If _skipCompare = "Y" Then
                        If (Churn.FetchValue("select count(*) from post.dbo.iytemp where (fac is null and name_i is not null)") > 0) Then
                            MsgBox("Already Load Discontinue File is available. Hence T-recon comparison cannot be done....", MsgBoxStyle.Critical, "CBS Migration Keys - DMCC ")
                        End If
                    End If
                    ' INSERT ... SELECT matches columns by position, not by alias. Man_El receives
                    ' the first character of cif_id, cif_ID receives scheme_i, Scheme_I receives
                    ' an empty string, man_type1 is copied and sol_id is empty. Scheme_I is filled
                    ' in later by the product updates.
                    s = " insert  into post.dbo.iy (SP,FAC,Product,BO_I,Balance_I,UnpdInt_I,OpenDt_I,Name_I,Addrs_I,Pin_I,PAN_I,JC_I,Mode_I,Hold_I,Sign_I,"
                    s &= " NomNo_I,Status_I,Pledge_I,ChqBk_I,UnChq_I,Discont_I,Dflt_I,SIAc_I,Hist_I,AgentID_I,LinkAC_I,DLT_I,DupCert_I,TDS_I,NomCnt_I,StChq_I,Man_El,cif_ID,Scheme_I,man_type1 ,sol_id  )"
                    s &= " select SP,FAC,Product,BO_I,Balance_I,UnpdInt_I,OpenDt_I,Name_I,Addrs_I,Pin_I,PAN_I,JC_I,Mode_I,Hold_I,Sign_I,"
                    s &= " NomNo_I,Status_I,Pledge_I,ChqBk_I,UnChq_I,Discont_I,Dflt_I,SIAc_I,Hist_I,AgentID_I,LinkAC_I,DLT_I, DupCert_I,TDS_I,NomCnt_I,StChq_I,left(cif_id,1),scheme_i, '' as schemea,man_type1,'' as sol_id   from  dbo.iytemp "
                    Churn.ExecQry(s, "ImportRecon", "iyimport1", 0)

                ElseIf i = 34 Then
                    ' The 34-field layout has no cif_ID and no sol_id, so the staging table ends
                    ' with Scheme_I and man_type1.
                    s = "CREATE TABLE post.[dbo].[IYtemp](" & _
                     "[SP] [varchar](255) NULL," & _
                     "[FAC] [varchar](255) NULL," & _
                     "	[Product] [varchar](255) NULL," & _
                     "	[BO_I] [varchar](255) NULL," & _
                      "[Balance_I] [varchar](255) NULL, " & _
                     "	[UnpdInt_I] [varchar](255) NULL," & _
                     "	[OpenDt_I] [varchar](255) NULL," & _
                     "	[Name_I] [varchar](255) NULL," & _
                     "[Addrs_I] [varchar](255) NULL," & _
                     "	[Pin_I] [varchar](255) NULL," & _
                     "	[PAN_I] [varchar](255) NULL," & _
                     "[JC_I] [varchar](255) NULL," & _
                     "[Mode_I] [varchar](255) NULL," & _
                     "	[Hold_I] [varchar](255) NULL," & _
                     "	[Sign_I] [varchar](255) NULL," & _
                     "	[NomNo_I] [varchar](255) NULL," & _
                     "[Status_I] [varchar](255) NULL," & _
                      "	[Pledge_I] [varchar](255) NULL," & _
                     "	[ChqBk_I] [varchar](255) NULL," & _
                     "	[UnChq_I] [varchar](255) NULL," & _
                     "[Discont_I] [varchar](255) NULL," & _
                     "	[Dflt_I] [varchar](255) NULL," & _
                     "	[SIAc_I] [varchar](255) NULL," & _
                     "	[Hist_I] [varchar](255) NULL," & _
                     "[AgentID_I] [varchar](255) NULL," & _
                     "	[LinkAC_I] [varchar](255) NULL," & _
                     "	[DLT_I] [varchar](255) NULL," & _
                     "	[DupCert_I] [varchar](255) NULL," & _
                     "[TDS_I] [varchar](255) NULL," & _
                     "	[NomCnt_I] [varchar](255) NULL," & _
                     "	[StChq_I] [varchar](255) NULL," & _
                     "	[Man_El] [varchar](255) NULL," & _
                     " [Scheme_I] [varchar](255) NULL," & _
                     "[man_type1][varchar](255) ) ON [PRIMARY]"
                    Churn.ExecQry(s, "ReconTable", "1C1", 0)
                    ' Uses the same four-fold apostrophe quoting as the 35-field load. The target
                    ' here is named without database and schema, so it resolves in the
                    ' connection's current database and default schema.
                    s = "DECLARE @stmt NVARCHAR(2000);" & _
                   "; SET @stmt = 'bulk insert iytemp from ''" & ofD.FileName.Replace("'", "''''") & "'' with " & _
                    "	(fieldterminator = ''~'',firstrow = 2,ROWTERMINATOR='''+char(10)+''')' exec sp_executesql @stmt;"
                    Churn.ExecQry(s, "ImportRecon", "BulkInsert2", 0)
                    If _skipCompare = "Y" Then
                        If (Churn.FetchValue("select count(*) from post.dbo.iytemp where (fac is null and name_i is not null)") > 0) Then
                            MsgBox("Already Load Discontinue File is available. Hence T-recon comparison cannot be done....", MsgBoxStyle.Critical, "CBS Migration Keys - DMCC ")
                        End If
                    End If
                    ' By position, Man_El receives the first character of Scheme_I, while cif_ID,
                    ' Scheme_I and sol_id receive empty strings.
                    s = " insert  into post.dbo.iy (SP,FAC,Product,BO_I,Balance_I,UnpdInt_I,OpenDt_I,Name_I,Addrs_I,Pin_I,PAN_I,JC_I,Mode_I,Hold_I,Sign_I,"
                    s &= " NomNo_I,Status_I,Pledge_I,ChqBk_I,UnChq_I,Discont_I,Dflt_I,SIAc_I,Hist_I,AgentID_I,LinkAC_I,DLT_I,DupCert_I,TDS_I,NomCnt_I,StChq_I,Man_El,cif_ID,Scheme_I,man_type1,sol_id   )"
                    s &= " select SP,FAC,Product,BO_I,Balance_I,UnpdInt_I,OpenDt_I,Name_I,Addrs_I,Pin_I,PAN_I,JC_I,Mode_I,Hold_I,Sign_I,"
                    s &= " NomNo_I,Status_I,Pledge_I,ChqBk_I,UnChq_I,Discont_I,Dflt_I,SIAc_I,Hist_I,AgentID_I,LinkAC_I,DLT_I, DupCert_I,TDS_I,NomCnt_I,StChq_I,left(Scheme_I,1),'' as cifa, '' as schemea ,man_type1 ,'' as sol_id from  dbo.iytemp "
                    Churn.ExecQry(s, "ImportRecon", "iyimport2", 0)

                ElseIf i = 36 Then
                    ' The 36-field layout adds sol_id after man_type1. It is the only layout whose
                    ' sol_id reaches IY.
                    s = "CREATE TABLE post.[dbo].[IYtemp](" & _
                     "[SP] [varchar](255) NULL," & _
                     "[FAC] [varchar](255) NULL," & _
                     "	[Product] [varchar](255) NULL," & _
                     "	[BO_I] [varchar](255) NULL," & _
                     "[Balance_I] [varchar](255) NULL, " & _
                     "	[UnpdInt_I] [varchar](255) NULL," & _
                     "	[OpenDt_I] [varchar](255) NULL," & _
                     "	[Name_I] [varchar](255) NULL," & _
                     "[Addrs_I] [varchar](255) NULL," & _
                     "	[Pin_I] [varchar](255) NULL," & _
                     "	[PAN_I] [varchar](255) NULL," & _
                     "[JC_I] [varchar](255) NULL," & _
                     "[Mode_I] [varchar](255) NULL," & _
                     "	[Hold_I] [varchar](255) NULL," & _
                     "	[Sign_I] [varchar](255) NULL," & _
                     "	[NomNo_I] [varchar](255) NULL," & _
                     "[Status_I] [varchar](255) NULL," & _
                      "	[Pledge_I] [varchar](255) NULL," & _
                     "	[ChqBk_I] [varchar](255) NULL," & _
                     "	[UnChq_I] [varchar](255) NULL," & _
                     "[Discont_I] [varchar](255) NULL," & _
                     "	[Dflt_I] [varchar](255) NULL," & _
                     "	[SIAc_I] [varchar](255) NULL," & _
                     "	[Hist_I] [varchar](255) NULL," & _
                     "[AgentID_I] [varchar](255) NULL," & _
                     "	[LinkAC_I] [varchar](255) NULL," & _
                     "	[DLT_I] [varchar](255) NULL," & _
                     "	[DupCert_I] [varchar](255) NULL," & _
                     "[TDS_I] [varchar](255) NULL," & _
                     "	[NomCnt_I] [varchar](255) NULL," & _
                     "	[StChq_I] [varchar](255) NULL," & _
                     "	[Man_El] [varchar](255) NULL," & _
                     "[cif_ID][varchar](12)," & _
                     "[Scheme_I] [varchar](255) NULL," & _
                     "[man_type1][varchar](255), " & _
                     "[sol_id] [varchar](8) NULL " & _
                      ") ON [PRIMARY]"
                    Churn.ExecQry(s, "ReconTable", "1C", 0)
                    s = "DECLARE @stmt NVARCHAR(2000);" & _
                   "; SET @stmt = 'bulk insert post.dbo.iytemp from ''" & ofD.FileName.Replace("'", "''''") & "'' with " & _
                    "	(fieldterminator = ''~'',firstrow = 2,ROWTERMINATOR='''+char(10)+''')' exec sp_executesql @stmt;"
                    Churn.ExecQry(s, "ImportRecon", "BulkInsert1", 0)
                    If _skipCompare = "Y" Then
                        If (Churn.FetchValue("select count(*) from post.dbo.iytemp where (fac is null and name_i is not null)") > 0) Then
                            MsgBox("Already Load Discontinue File is available. Hence T-recon comparison cannot be done....", MsgBoxStyle.Critical, "CBS Migration Keys - DMCC ")
                        End If
                    End If
                    ' The mapping by position is the same as in the 35-field layout, except that
                    ' sol_id is copied from the file.
                    s = " insert  into post.dbo.iy (SP,FAC,Product,BO_I,Balance_I,UnpdInt_I,OpenDt_I,Name_I,Addrs_I,Pin_I,PAN_I,JC_I,Mode_I,Hold_I,Sign_I,"
                    s &= " NomNo_I,Status_I,Pledge_I,ChqBk_I,UnChq_I,Discont_I,Dflt_I,SIAc_I,Hist_I,AgentID_I,LinkAC_I,DLT_I,DupCert_I,TDS_I,NomCnt_I,StChq_I,Man_El,cif_ID,Scheme_I,man_type1,sol_id   )"
                    s &= " select SP,FAC,Product,BO_I,Balance_I,UnpdInt_I,OpenDt_I,Name_I,Addrs_I,Pin_I,PAN_I,JC_I,Mode_I,Hold_I,Sign_I,"
                    s &= " NomNo_I,Status_I,Pledge_I,ChqBk_I,UnChq_I,Discont_I,Dflt_I,SIAc_I,Hist_I,AgentID_I,LinkAC_I,DLT_I, DupCert_I,TDS_I,NomCnt_I,StChq_I,left(cif_id,1),scheme_i, '' as schemea,man_type1,sol_id   from  dbo.iytemp "
                    Churn.ExecQry(s, "ImportRecon", "iyimport1", 0)

                End If
                ' _skipCompare is cleared once the rows are copied, and cleared again after the
                ' scheme updates.
                _skipCompare = ""
                ' With _useAltCompare set, IY still holds the kept nameless rows, so only named
                ' rows are counted. Otherwise IY was empty before the copy, and every row counts.
                If _useAltCompare = "Y" Then
                    ILRcount = Churn.FetchValue("select count(*) from post.dbo.iy where name_i is not null")
                Else
                    ILRcount = Churn.FetchValue("select count(*) from post.dbo.iy ")
                End If
                ILRTcount = Churn.FetchValue("select count(*) from dbo.iytemp")
                ' li is the number of staging rows that did not reach IY. For example, 1,000 rows
                ' in IYtemp and 990 in IY give li = 10.
                li = ILRTcount - ILRcount
                If li > 0 Then
                    ' ILRcount is reused here for the number of nameless rows in IY. More than one
                    ' such row stops the application after the message.
                    ILRcount = Churn.FetchValue("select count(*) from post.dbo.iy where name_i is null")
                    If ILRcount > 1 Then
                        MsgBox("You imported load Discontinue file but you imported T-recon file for comparison hence exists .", MsgBoxStyle.Exclamation, "CBS Migration Keys - DMCC ")
                        End
                    End If
                    ' The skipped count is logged and reported; the example above shows "Imported
                    ' 990 records" and "Skipped 10 records". End then stops the application, so no
                    ' scheme codes are assigned.
                    Churn.WriteLog("Skipped Records:" & li)
                    Me.Cursor = Cursors.Default
                    MsgBox("Imported " & ILRTcount - li & " records." & vbCrLf & _
                    "Skipped " & li & " records. Kindly see the errorlog file for more information...", MsgBoxStyle.Exclamation, "CBS Migration Keys - DMCC ")
                    End
                End If

                ' These updates run in order, and a later match overwrites an earlier one. A
                ' product starting with SBDIS first gets SB from the rule below and then SDS, so
                ' reordering overlapping prefixes changes the result.
                Churn.ExecQry("Update dbo.iy set scheme_I = 'KVP' WHERE LEFT(PRODUCT,3) = 'KVP'", "UPDATE", "1", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'NS8' WHERE LEFT(PRODUCT,4) = 'NSC8'", "UPDATE", "2", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'NS9' WHERE LEFT(PRODUCT,4) = 'NSC9'", "UPDATE", "3", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'PPF' WHERE LEFT(PRODUCT,3) = 'PPF'", "UPDATE", "4", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'SB' WHERE LEFT(PRODUCT,2) = 'SB'", "UPDATE", "5", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'SDS' WHERE LEFT(PRODUCT,5) = 'SBDIS'", "UPDATE", "5", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'RD' WHERE LEFT(PRODUCT,2) = 'RD'", "UPDATE", "6", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'MIS' WHERE LEFT(PRODUCT,3) = 'MIS'", "UPDATE", "7", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'N92' WHERE LEFT(PRODUCT,4) = 'NSS9'", "UPDATE", "8", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'TD' WHERE LEFT(PRODUCT,2) = 'TD'", "UPDATE", "9", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'SCS' WHERE LEFT(PRODUCT,3) = 'SCS'", "UPDATE", "10", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'PPL' WHERE LEFT(PRODUCT,5) = 'LNPPF'", "UPDATE", "11", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'RDL' WHERE LEFT(PRODUCT,4) = 'LARD'", "UPDATE", "12", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'N87' WHERE LEFT(PRODUCT,4) = 'NSS8'", "UPDATE", "13", 0)
                Churn.ExecQry("Update dbo.iy set scheme_I = 'SSA' WHERE LEFT(PRODUCT,3) = 'SSA'", "UPDATE", "14", 0)
                ' With kept discontinue rows, codes come from the last four characters of FAC, for
                ' trimmed FAC values of at least 12 characters. These updates run after the prefix
                ' rules above, so they override them for such rows. For example, FAC 123456780155
                ' ends in 0155 and gets C1. They apply to every IY row, the kept ones included.
                If _useAltCompare = "Y" Then
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C1' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0155'", "UPDATE", "14", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C2' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0156'", "UPDATE", "15", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C3' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0157'", "UPDATE", "16", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C4' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0158'", "UPDATE", "17", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C5' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0159'", "UPDATE", "18", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C6' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0160'", "UPDATE", "19", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C7' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0161'", "UPDATE", "20", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C8' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0162'", "UPDATE", "21", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'CC' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0163'", "UPDATE", "22", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'DD' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0148'", "UPDATE", "23", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'DE' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0147'", "UPDATE", "24", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'IP' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0144'", "UPDATE", "26", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'MS' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0138'", "UPDATE", "27", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'N1' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0154'", "UPDATE", "28", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'N2' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0153'", "UPDATE", "29", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'N3' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0152'", "UPDATE", "30", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'ND' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0145'", "UPDATE", "31", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'NS' where len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0149'", "UPDATE", "32", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'S1' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0150'", "UPDATE", "33", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'S2' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0151'", "UPDATE", "34", 0)
                    ' SC is the only code in this branch still taken from a product prefix.
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'SC' WHERE LEFT(PRODUCT,5) = 'SSC10'", "UPDATE", "35", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'T1' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0141'", "UPDATE", "36", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'T2' where len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0142'", "UPDATE", "37", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'T3' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0143'", "UPDATE", "38", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'FD' WHERE len(rtrim(fac))>= 12 and  right(rtrim(fac),4) = '0139'", "UPDATE", "39", 0)
                Else
                    ' Without kept discontinue rows, the same codes come from product prefixes
                    ' instead. FD alone needs an exact product match.
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C1' WHERE LEFT(PRODUCT,5) = 'NSCI1'", "UPDATE", "14", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C2' WHERE LEFT(PRODUCT,5) = 'NSCI2'", "UPDATE", "15", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C3' WHERE LEFT(PRODUCT,5) = 'NSCI3'", "UPDATE", "16", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C4' WHERE LEFT(PRODUCT,5) = 'NSCI4'", "UPDATE", "17", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C5' WHERE LEFT(PRODUCT,5) = 'NSCI5'", "UPDATE", "18", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C6' WHERE LEFT(PRODUCT,5) = 'NSCI6'", "UPDATE", "19", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C7' WHERE LEFT(PRODUCT,5) = 'NSCI7'", "UPDATE", "20", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'C8' WHERE LEFT(PRODUCT,5) = 'NSC10'", "UPDATE", "21", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'CC' WHERE LEFT(PRODUCT,4) = 'POC5'", "UPDATE", "22", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'DD' WHERE LEFT(PRODUCT,5) = 'DDC10'", "UPDATE", "23", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'DE' WHERE LEFT(PRODUCT,5) = 'NDC12'", "UPDATE", "24", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'IP' WHERE LEFT(PRODUCT,3) = 'IVP'", "UPDATE", "26", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'MS' WHERE LEFT(PRODUCT,3) = 'MSY'", "UPDATE", "27", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'N1' WHERE LEFT(PRODUCT,4) = 'NSC5'", "UPDATE", "28", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'N2' WHERE LEFT(PRODUCT,4) = 'NSC7'", "UPDATE", "29", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'N3' WHERE LEFT(PRODUCT,5) = 'NSC12'", "UPDATE", "30", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'ND' WHERE LEFT(PRODUCT,3) = 'NDB'", "UPDATE", "31", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'NS' WHERE LEFT(PRODUCT,4) = 'NSAC'", "UPDATE", "32", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'S1' WHERE LEFT(PRODUCT,5) = 'NPS12'", "UPDATE", "33", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'S2' WHERE LEFT(PRODUCT,5) = 'NPS10'", "UPDATE", "34", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'SC' WHERE LEFT(PRODUCT,5) = 'SSC10'", "UPDATE", "35", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'T1' WHERE LEFT(PRODUCT,4) = 'CTD5'", "UPDATE", "36", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'T2' WHERE LEFT(PRODUCT,5) = 'CTD10'", "UPDATE", "37", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'T3' WHERE LEFT(PRODUCT,5) = 'CTD15'", "UPDATE", "38", 0)
                    Churn.ExecQry("Update dbo.iy set scheme_I = 'FD' WHERE PRODUCT = 'FD'", "UPDATE", "39", 0)
                End If
                ' KVN is applied last in both branches, after every other rule.
                Churn.ExecQry("Update dbo.iy set scheme_I = 'KVN' WHERE LEFT(PRODUCT,3) = 'KVN'", "UPDATE", "40", 0)

                ' The button is enabled only when the import reaches this point. Every earlier
                ' exit leaves it as it was.
                btnCtrl.Enabled = True
                _skipCompare = ""
            Else
                _skipCompare = "Y"
            End If
        Else
            ' After this message, End stops the application for any path of 100 or more
            ' characters.
            MsgBox("File path size should not be more than 100 characters. Hence exists ", MsgBoxStyle.Critical, "CBS Migration Keys - DMCC ")
            End
        End If
    End Sub

End Class
