' Builds the control reports for an office's accounts. One button handler reads the office
' identity from dcl.default_po_name and checks which optional scheme tables exist. It then
' rebuilds the DP work table, fills it with every live account per scheme, and repeats the listing
' from an MDE database when the server has one. Connection details come from the server and
' password boxes and are kept in cnVals, which is built for POST, switched to MDE and switched
' back, so the order of these steps matters. After DP is filled, DS rows are relabelled SDS, and
' any row without a balance stops the run; otherwise the encoded file and the printed report are
' produced.
Imports System.Data.SqlClient
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Math
Partial Public Class ReconciliationForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Server name typed by the user; it goes into every connection string built here, always with
    ''' the sa login.
    ''' </summary>
    Friend WithEvents ServerTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Password for the sa login, placed as typed into each connection string.
    ''' </summary>
    Friend WithEvents PasswordTextBox As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Wait screen shown while PrepareLiveList runs its inserts and closed when they finish.
    ''' </summary>
    Private pgWheel As New pgWheel
    Dim start_Time As String
    ''' <summary>
    ''' Ten-digit stamp taken at the same moment as start_Time: two digits each for day, month,
    ''' year, hour and minute.
    ''' </summary>
    Dim tStamp As String
    ''' <summary>
    ''' Becomes 1 when an nscix_binder table exists and gates the NS9 insert. Only the MDE check
    ''' ever resets it to 0, so once set by the POST check it stays 1 on later clicks.
    ''' </summary>
    Dim tnscix As Integer
    ''' <summary>
    ''' Becomes 1 when manual_nss87_indexreg exists and gates the N87 and discontinued inserts; it
    ''' is reset the same way as tnscix.
    ''' </summary>
    Dim tdisc As Integer
    ''' <summary>
    ''' Becomes 1 when ssa_indexreg exists in POST and gates the SSA insert; it is never reset or
    ''' rechecked against MDE.
    ''' </summary>
    Dim tssa As Integer
    ''' <summary>
    ''' Runs the whole report in a fixed order: office identity, table flags, DP rebuild and fill,
    ''' optional MDE pass, DS relabel, null-balance check, then file and print. A failure in the MDE
    ''' steps ends the application rather than returning.
    ''' </summary>
    Private Sub btnCtrl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        start_Time = Now.ToString("dd/MM/yyy HH:mm")
        tStamp = Now.ToString("ddMMyyHHmm")
        cnVals = "Data Source=" + ServerTextBox.Text + ";Initial Catalog=POST;User ID=sa;Password=" + PasswordTextBox.Text
        ' The office the reports are made for.
        poCode = "'" & FetchValue("select pocode from dcl.default_po_name") & "'"
        ' poCode above is wrapped in single quotes, so a code X is held as 'X'; poPin and tponame
        ' keep the raw values.
        poPin = FetchValue("select popin from dcl.default_po_name")
        tponame = FetchValue("select poname from dcl.default_po_name")
        param1.Text = tponame

        ' Each check counts user tables (type U) of that name in POST. A count above 0 sets the
        ' flag, and a count of 0 leaves the earlier value in place.
        If FetchValue("SELECT COUNT(name) FROM post.dbo.sysobjects WHERE name = 'nscix_binder' AND type in (N'U')") > 0 Then tnscix = 1
        If FetchValue("SELECT COUNT(name) FROM post.dbo.sysobjects WHERE name  = 'manual_nss87_indexreg' AND type in (N'U')") > 0 Then tdisc = 1
        If FetchValue("SELECT COUNT(name) FROM post.dbo.sysobjects WHERE name  = 'ssa_indexreg' AND type in (N'U')") > 0 Then tssa = 1

        ' DP must be dropped and recreated before PrepareLiveList inserts, or rows from an earlier
        ' run would stay mixed in.
        CreateReconTables()

        PrepareLiveList()

        GenLiveListVals()


        Dim con2 As SqlConnection
        con2 = Nothing
        Dim sql As String
        Dim mde_flag As Integer = 0
        Try
            con2 = New SqlConnection(cnVals)
            ' Gives 1 when a database named mde exists on the server, otherwise 0.
            sql = "SELECT COUNT (*) FROM sys.sysdatabases where name='mde'"
            con2.Open()
            Dim cmd As New SqlCommand(sql, con2)
            mde_flag = CInt(cmd.ExecuteScalar())
        Catch ex As Exception
            ' The End that follows stops the whole application, not just this handler.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "CBS Migration Keys")
            End
        Finally
            con2.Close()

        End Try

        ' With MDE present, the same connection object is pointed at the MDE catalog. The nscix
        ' and nss87 flags are recomputed from MDE, set to 0 when absent, and the manual lists are
        ' built. tssa keeps its POST result.
        If mde_flag > 0 Then
            cnVals = "Data Source=" + ServerTextBox.Text + ";Initial Catalog=MDE;User ID=sa;Password=" + PasswordTextBox.Text
            con2.ConnectionString = cnVals
            Try

                con2.Open()
                If FetchValue("SELECT COUNT(name) FROM mde.dbo.sysobjects WHERE name = 'nscix_binder' AND type in (N'U')") > 0 Then tnscix = 1 Else tnscix = 0
                If FetchValue("SELECT COUNT(name) FROM mde.dbo.sysobjects WHERE name  = 'manual_nss87_indexreg' AND type in (N'U')") > 0 Then tdisc = 1 Else tdisc = 0

                Prepare_Man_List()
                Gen_Man_ListVals()


            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "CBS Migration Keys")
                End
            Finally
                con2.Close()
            End Try
        End If
        ' Discards pooled connections for con2's current string, which is MDE if that branch ran
        ' and POST otherwise.
        SqlConnection.ClearPool(con2)
        ' Restores cnVals to the POST catalog before the DP work continues.
        cnVals = "Data Source=" + ServerTextBox.Text + ";Initial Catalog=POST;User ID=sa;Password=" + PasswordTextBox.Text
        ' Rows from the second discontinued insert carry scheme DS from manual_sbdisc_indexreg.
        ' Relabelling them SDS gives them the same code as the SD, PA, MV and PP rows.
        ExecQry("update DP set Scheme_D = 'SDS' where Scheme_D = 'DS'", "Update", "DS", 0)

        ' Every DP row must have a balance by now. A single null balance writes the error file and
        ' leaves the handler before the encoded file or report are made.
        If FetchValue("select count(*) from dp where balance_d is null") > 0 Then
            GennullFile()
            MsgBox("Generating List of Accounts failed because of null balance ." & vbCrLf & "Open the file with extension err and rectify the error then re-run the application.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "CBS Migration Keys")
            Exit Sub
        End If

        GenEncFile()

        PrintLiveAccounts()

        ' A 'Y' in terror only adds this notice; the finish message below is shown either way.
        If terror = "Y" Then
            MsgBox("There are some error while generating report. Hence kindly send file named with your Sanchaypost code and EXECLOG for solution", MsgBoxStyle.Information, "CBS Migration Keys")
        End If

        MsgBox("Finished printing control reports.", MsgBoxStyle.Information, "CBS Migration Keys")

    End Sub
    ''' <summary>
    ''' Drops DP and IY if present, then creates an empty DP with every column nullable, so each
    ''' scheme's insert fills only the columns it has. IY is only dropped here. Scheme_D is char(3),
    ''' so 'SB' is stored as 'SB ', but SQL Server equality ignores trailing spaces, so the DS to
    ''' SDS update still matches 'DS '.
    ''' </summary>
    Private Sub CreateReconTables()

        ExecQry("IF  EXISTS (SELECT * FROM sysobjects WHERE id = OBJECT_ID(N'[dbo].[DP]') AND type in (N'U')) drop table [dbo].[dp]", "ReconTable", "(1)", 0)
        ExecQry("IF  EXISTS (SELECT * FROM sysobjects WHERE id = OBJECT_ID(N'[dbo].[IY]') AND type in (N'U')) DROP TABLE [dbo].[IY]", "ReconTable", "(2)", 0)

        ' The vbTab pieces inside the DDL are only whitespace to SQL Server.
        Dim tsql As String = "CREATE TABLE [dbo].[DP](" _
                            & "[Acctno] [varchar](10) NULL," _
                            & "[CC_D] [varchar](50) NULL," & vbTab _
                            & "[Scheme_D] [char](3) NULL," _
                            & "[BO_D] [varchar](50) NULL," _
                            & "[Balance_D] [money] NULL," _
                            & "[UnpdInt_D] [money] NULL," _
                            & "[OpenDt_D] [datetime] NULL," _
                            & "[Name_D] [varchar](50) NULL," & vbTab _
                            & "[Addrs_D] [varchar](200) NULL," _
                            & "[Pin_D] [varchar](50) NULL," _
                            & "[PAN_D] [varchar](25) NULL," _
                            & "[JC_D] [varchar](35) NULL," _
                            & "[Mode_D] [char](2) NULL," _
                            & "[Hold_D] [int] NULL," _
                            & "[Sign_D] [tinyint] NULL," _
                            & "[NomNo_D] [int] NULL," _
                            & "[Status_D] [char](10) NULL," _
                            & "[Pledge_D] [tinyint] NULL," _
                            & "[ChqBk_D] [tinyint] NULL," _
                            & "[UnChq_D] [int] NULL," & vbTab _
                            & "[Discont_D] [char] (1) NULL," & vbTab _
                            & "[Dflt_D] [int] NULL," _
                            & "[SIAc_D] [int] NULL," _
                            & "[Hist_D] [int] NULL," _
                            & "[AgentID_D] [varchar](25) NULL," _
                            & "[LinkAc_D] [int] NULL, " _
                            & "[DLT_D] [datetime] NULL," _
                            & "[DupCert_D] [tinyint] NULL," _
                            & "[TDS_D] [char](3) NULL," _
                            & "[NomCnt_D] [int] NULL," & vbTab _
                            & "[StChq_D] [int] NULL," _
                            & "[ACTYPE_D] [char](5) NULL, " _
                            & "[Minor_D] [tinyint] NULL," _
                            & "[Man_ED] [char](1) NULL," _
                            & "[Man_type] [char](3) NULL" _
                            & ") ON [PRIMARY]"
        ExecQry(tsql, "ReconTable", "1A", 0)
    End Sub
    ''' <summary>
    ''' Appends one DP row per live account or certificate for each scheme, writing a scheme code to
    ''' Scheme_D, 'E' to Man_ED and an empty CC_D unless the scheme builds one. Account inserts join
    ''' dcl.default_po_name on pocode so only the current office is taken, and they skip account
    ''' number 0. Optional inserts depend on flags that btnCtrl_Click must set first.
    ''' </summary>
    Private Sub PrepareLiveList()
        pgWheel.ShowWaitScreen("Initialising Tables")

        ' SB takes live accounts whose type is not SD, PA, MV or PP, and the next insert takes
        ' exactly those four types as SDS. Each live indexreg account therefore lands in one of
        ' the two. Live means status o, ti, s, f or p.
        ExecQry("insert into dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,actype_d,cc_d,man_ed) select 'SB',acctno,rtrim(ltrim(name1)),rtrim(ltrim(addr1)),pincode1,opendate,actype,'','E' from dcl.indexreg a, dcl.default_po_name b" & _
            " where actype not in ('SD','PA','MV','PP')  AND   acctno <> 0 and (acstatus in ('o', 'ti','s','f','p'))  and (a.pocode = b.pocode) order by acctno", "Live Accounts", "SB", 10000)

        ExecQry("insert into dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,actype_d,cc_d,man_ed) select 'SDS',acctno,rtrim(ltrim(name1)),rtrim(ltrim(addr1)),pincode1,opendate,actype,'','E' from dcl.indexreg a, dcl.default_po_name b" & _
            " where actype  in ('SD','PA','MV','PP')  AND   acctno <> 0 and (acstatus in ('o', 'ti','s','f','p'))  and (a.pocode = b.pocode) order by acctno", "Live Accounts", "SDS", 10000)


        ' RD counts as live when remarks start with New, discontinued or xfrd-in.
        ExecQry("insert into dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,actype_d,cc_d,man_ed) select 'RD',ACCTNO,rtrim(ltrim(name1)),rtrim(ltrim(addr1)),pincode1,opendate,actype,'','E' from dcl.rdindex a, dcl.default_po_name b" & _
             " where acctno <> 0 and (remarks like 'New%' or remarks like 'discontinued%' or remarks like 'xfrd-in%')  and (a.pocode = b.pocode) order by acctno", "Live Accounts", "RD", 10000)

        ' MIS works by exclusion: remarks starting with closed, xfrd-out or claim are dropped.
        ' Rows with null remarks are dropped too, because NOT LIKE on NULL is never true.
        ExecQry("insert into dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,actype_d,cc_d,man_ed) select 'MIS',ACCTNO,rtrim(ltrim(name1)),rtrim(ltrim(addr1)),pincode1,opendate,actype,'','E' from dcl.mindxreg  a, dcl.default_po_name b" & _
            " where acctno <> 0 and (remarks not like 'closed%' and remarks not like 'xfrd-out%' and remarks not like 'claim%')  and (a.pocode = b.pocode) order by acctno", "Live Accounts", "MIS", 10000)

        ' addr2 is wrapped in isnull so a missing second line does not make the whole address
        ' null. TDS_D defaults to 'N', and only accounts with at least one scs_ledger row are
        ' taken.
        ExecQry("insert into dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,cc_d,tds_d,man_ed) select 'SCS',ACCTNO,rtrim(ltrim(name1)),ltrim(RTRIM(ADDR1))+isnull(ltrim(RTRIM(addr2)),''),pincode,ibbdate,'','N','E' from dcl.scs_index a, dcl.default_po_name b" & _
           " where acctno <> 0 and (acstatus in ('O','TI'))  and (a.pocode = b.pocode) and acctno in (select distinct acctno from dcl.scs_ledger) order by acctno", "Live Accounts", "SCS", 10000)

        ' PPF keeps every account whose status is not AC, CC, C or TO.
        ExecQry("insert into dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,actype_d,cc_d,man_ed)select 'PPF',ACCTNO,rtrim(ltrim(name)),ltrim(rtrim(addr)),pincode,opendate,actype,'','E' from dcl.ppf_indexreg a, dcl.default_po_name b" & _
            " where acctno <> 0 and (status not in ('AC','CC','C','TO')) and (a.pocode = b.pocode) order by acctno", "Live Accounts", "PPF", 5000)

        ' The certificate's SLNO becomes Acctno and prefix plus trimmed suffix becomes CC_D, so
        ' prefix AB with suffix 123 gives AB123. KVP takes certificates keyed and bought on or
        ' before a fixed cutoff. 'CANCELLED' has no wildcard, so only that exact remark is
        ' excluded.
        ExecQry("insert into dp (scheme_d,acctno,cc_d,man_ed,opendt_d)select 'KVP',SLNO,RTRIM(PREFIX)+RTRIM(CAST(SUFFIX AS CHAR)),'E',transdate from dcl.kvp_gardfile where remarks " & _
          "not like 'TRANSFFERED%' and remarks not like 'TRANSFERRED%' and remarks not like 'DISCHARGED%' and remarks not like 'CANCELLED' and status <> 'X' and keydate <= '11/30/2011' and slno  " & _
          "in (select slno from dcl.kvp_binder where (remarks like 'Purchased%' or remarks like 'xfr-in%' or remarks like 'xfrd as security%' or remarks like 'unpledged%' or remarks " & _
         "like 'xfrdassecurity%') and transdate <= '11/30/2011')" & vbTab & "order by slno", "Live Accounts", "KVP", 10000)

        ' KVN uses the same rules but only certificates keyed and bought on or after a later
        ' cutoff, and it stores no open date.
        ExecQry("insert into dp (scheme_d,acctno,cc_d,man_ed)select 'KVN',SLNO,RTRIM(PREFIX)+RTRIM(CAST(SUFFIX AS CHAR)),'E' from dcl.kvp_gardfile where remarks " & _
         "not like 'TRANSFFERED%' and remarks not like 'TRANSFERRED%' and remarks not like 'DISCHARGED%' and remarks not like 'CANCELLED' and status <> 'X' and keydate >= '11/18/2014' and slno  " & _
         "in (select slno from dcl.kvp_binder where (remarks like 'Purchased%' or remarks like 'xfr-in%' or remarks like 'xfrd as security%' or remarks like 'unpledged%' or remarks " & _
        "like 'xfrdassecurity%') and transdate >= '11/18/2014')" & vbTab & "order by slno", "Live Accounts", "KVN", 10000)


        ' Rows are stored as NS8 although the label passed is NSC. The binder subquery has no date
        ' limit.
        ExecQry("insert into dp (scheme_d,acctno,cc_d,man_ed)select 'NS8',SLNO,RTRIM(PREFIX)+RTRIM(CAST(SUFFIX AS CHAR)),'E' from dcl.nsc_gardfile where remarks " & _
         "not like 'TRANSFFERED%' and remarks not like 'TRANSFERRED%' and remarks not like 'DISCHARGED%' and remarks not like 'CANCELLED'  and  status <> 'X' and slno  " & _
         "in (select slno from dcl.nsc_binder where remarks like 'Purchased%' or  " & _
         "remarks like 'xfr-in%' or remarks like 'xfrd as security%' or remarks like 'unpledged%' or remarks   " & _
         "like 'xfrdassecurity%') order by slno", "Live Accounts", "NSC", 10000)



        ' TD is the only regular scheme here that fills Balance_D, taking it from dipamt.
        ExecQry("insert into dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,actype_d,balance_d,cc_d,man_ed) select 'TD',ACCTNO,rtrim(ltrim(name1)),ltrim(rtrim(addr1)),pincode1,opendate,ACCTTYPE,dipamt,'','E' from dcl.td_indexreg a, dcl.default_po_name b" & _
                                 " where acctno <> 0 and (remarks like 'new%' or remarks like 'xfrd-in%' or remarks like 'pledged%')  and (a.pocode = b.pocode) and acctno in (select distinct acctno from dcl.td_ledger) order by acctno", "Live Accounts", "TD", 5000)

        ' N92 rows carry no address or pincode.
        ExecQry("insert into dp (scheme_d,acctno,name_d,opendt_d,actype_d,cc_d,man_ed) select 'N92',ACCTNO,rtrim(ltrim(name)),opendate,acttype,'','E' from dcl.nss_indexreg a, dcl.default_po_name b" & _
            " where acctno <> 0 and (actstatus in ('O', 'TI')) and (a.pocode = b.pocode) and acctno in (select distinct acctno from dcl.nss_ledger) order by acctno", "Live Accounts", "N92", 0)


        If tdisc = 1 Then
            ' The name is cut to its first 20 characters.
            ExecQry("insert into dp (scheme_d,acctno,name_d,opendt_d,actype_d,cc_d,man_ed) select 'N87',ACCTNO,left(rtrim(ltrim(name)),20),opendate,acttype,'','E' from dcl.manual_nss87_indexreg a, dcl.default_po_name b" & _
             " where acctno <> 0 and (actstatus in ('O', 'TI')) and (a.pocode = b.pocode) and acctno in (select distinct acctno from dcl.manual_nss87_ledger) order by acctno", "Live Accounts", "N87", 0)


            ' The latest ledger row per account is found by joining to MAX(seqno); for seqnos 1, 2
            ' and 3, row 3's balance is used. Only live non-DS accounts are taken. The mapping
            ' table turns the new account number back into oldacctno, which is what DP stores,
            ' with the indexreg scheme as Scheme_D.
            ExecQry("insert into dp (scheme_d,acctno,balance_d,cc_d,man_ed) select a.scheme as scheme,oldacctno, balance,'','E' from (select SCHEME,A.ACCTNO AS ACCTNO,balance  from (select a.acctno as acctno, balance from (select acctno,balance,seqno  from dcl.manual_sbdisc_ledger ) a, " & _
                    " (select acctno,MAX(seqno) as seqno from dcl.manual_sbdisc_ledger group by acctno) b  where a.acctno = b.acctno and  a.seqno = b.seqno ) a, (select acctno,scheme from dcl.manual_sbdisc_indexreg where scheme <> 'DS' and actstatus in ('O','TI')) b   where a.acctno = b.acctno) a , " & _
                    " (select scheme,oldacctno,newacctno from dcl.manual_sbdisc_oldacctno_newacctno ) b   where a.acctno = b.newacctno  and a.scheme = b.scheme", "Live Accounts", "Discontinue1", 0)

            ' Same latest-balance lookup for DS accounts, also copying name and open date, acttype
            ' into Mode_D, and 'DS' into Man_type. btnCtrl_Click later relabels these rows SDS.
            ExecQry("insert into dp (scheme_d,acctno,balance_d,cc_d,man_ed,opendt_d,name_d,mode_d,man_type) select a.scheme as scheme,oldacctno, balance,'','E',opendate, name,acttype,'DS'  from (select scheme,A.ACCTNO AS ACCTNO,balance,opendate, name,acttype    from   (select a.acctno as acctno, balance from (select acctno,balance,seqno  from dcl.manual_sbdisc_ledger) a, " & _
                    " (select acctno,MAX(seqno) as seqno from dcl.manual_sbdisc_ledger group by acctno ) b  where a.acctno = b.acctno and   a.seqno = b.seqno ) a, (select acctno,scheme,name,acttype,opendate  from dcl.manual_sbdisc_indexreg where scheme = 'DS' and actstatus in ('O','TI')) b    where a.acctno = b.acctno) a ,  (select scheme,oldacctno,newacctno from dcl.manual_sbdisc_oldacctno_newacctno ) b   " & _
                    " where (a.acctno = b.newacctno And a.scheme = b.scheme)", "Live Accounts", "Discontinue2", 0)

        End If


        If tnscix = 1 Then
            ExecQry("insert into dp (scheme_d,acctno,cc_d,man_ed)select 'NS9',SLNO,RTRIM(PREFIX)+RTRIM(CAST(SUFFIX AS CHAR)),'E' from dcl.nscix_gardfile where remarks " & _
               "not like 'TRANSFFERED%' and remarks not like 'TRANSFERRED%' and remarks not like 'DISCHARGED%' and remarks not like 'CANCELLED'  and status <> 'X' and slno  " & _
               "in (select slno from dcl.nscix_binder where remarks like 'Purchased%' or remarks like 'xfr-in%' or remarks like 'xfrd as security%' or remarks like 'unpledged%' " _
                      & " or remarks like 'xfrdassecurity%') order by slno", "Live Accounts", "NSCIX", 10000)
        End If

        If tssa = 1 Then
            ' Both pocode sides are compared under the database default collation, so differing
            ' column collations do not raise a collation conflict error.
            ExecQry("insert into dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,actype_d,cc_d,man_ed)select 'SSA',ACCTNO,rtrim(ltrim(name)),ltrim(rtrim(addr)),pincode,opendate,'','','E' from dcl.ssa_indexreg a, dcl.default_po_name b" & _
               " where acctno <> 0 and (status not in ('AC','CC','C','TO')) and (a.pocode collate database_default = b.pocode collate database_default) order by acctno", "Live Accounts", "SSA", 5000)
        End If
        ' Closed only after the final optional insert, so the wait screen covers every scheme.
        pgWheel.CloseWaitScreen()

    End Sub
End Class
