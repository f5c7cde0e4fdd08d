' Builds a reconciliation data set and its output files. On load it fixes the last working day and
' the SQL date values derived from it. Prepare_Man_List fills post.dbo.dp with live accounts and
' certificates of each scheme, every row tagged man_ed 'M'. GenEncFile writes dp as encrypted SQL
' value lists, while GennullFile and GennullFile1 write plain pipe-separated error lists. Each
' file generator slices curdate, so Load must run first, and tponame, poPin, poCode and tStamp
' must hold values before any file is written.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports kslCrypto

Partial Class ReconciliationForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Its Text is the first "~"-separated item of the header line in every generated file.
    ''' </summary>
    Friend WithEvents param1 As System.Windows.Forms.Label
    ''' <summary>
    ''' Last working day as dd/MM/yyyy, set on load; the file generators cut it by fixed character
    ''' positions.
    ''' </summary>
    Private curdate As String
    Private poCode As String
    Private poPin As String
    Private tponame As String
    ''' <summary>
    ''' curdate reshaped to ddMMyyyy for use in file names.
    ''' </summary>
    Private tcurdate As String

    ''' <summary>
    ''' Sets the dates the reports are made for: the last working day before today (Sunday is no
    ''' working day) and the SQL values spliced into the statements from it.
    ''' </summary>
    Private Sub ReconciliationForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ' Yesterday, stepped back one more day if it is a Sunday, so a Monday run reports on the
        ' Saturday.
        Dim lastWDay As Date = Today.AddDays(-1)
        If lastWDay.DayOfWeek = DayOfWeek.Sunday Then lastWDay = lastWDay.AddDays(-1)
        ' The day after the last working day, also skipping Sunday: a Saturday last working day
        ' gives the following Monday.
        Dim nextWDay As Date = lastWDay.AddDays(1)
        If nextWDay.DayOfWeek = DayOfWeek.Sunday Then nextWDay = nextWDay.AddDays(1)
        ' Invariant culture keeps the digits and "/" separators fixed whatever the machine's
        ' regional settings are.
        curdate = lastWDay.ToString("dd/MM/yyyy", inv)
        param3.Text = "Last working day: " & curdate
        ' Quoted month-first literal, ready to be spliced straight into a SQL statement.
        nxtWDay = "'" & nextWDay.ToString("MM/dd/yyyy", inv) & "'"
        nxDay = nextWDay.Day.ToString
        ' Last calendar day of the month of the last working day, so a last working day in
        ' February of a leap year gives day 29.
        monthEnd = "'" & New Date(lastWDay.Year, lastWDay.Month, Date.DaysInMonth(lastWDay.Year, lastWDay.Month)).ToString("MM/dd/yyyy", inv) & "'"
        ' The financial year starts in April, so months 1 to 3 belong to the year that began the
        ' previous calendar year: month 2 of year N gives 'N-1-N'.
        Dim finYear As Integer = If(lastWDay.Month < 4, lastWDay.Year - 1, lastWDay.Year)
        tdsYear = "finyear = '" & finYear & "-" & (finYear + 1) & "'"
    End Sub

    Private Sub GenEncFile()
        Dim cr As New Cryptx
        ' Takes characters 0-1, 3-4 and 6-9 of the dd/MM/yyyy string, so "05/03/yyyy" becomes
        ' "0503yyyy"; this depends on the exact format set on load.
        tcurdate = curdate.Substring(0, 2) & curdate.Substring(3, 2) & curdate.Substring(6, 4)
        ' The name is built from the office name with apostrophes removed, the pin, the fixed
        ' "_2_4_3_ " part (which includes a space), the time stamp and the date. FileMode.Create
        ' replaces any file of the same name.
        Using sw As New StreamWriter(File.Open(tponame.Replace("'", "") & "_" & poPin & "_2_4_3_ " & tStamp & "_" & tcurdate & ".dmcc", FileMode.Create))
            ' The header line is encrypted like the data lines and joins the label text, office
            ' code, pin and time stamp with "~".
            sw.WriteLine(cr.Encrypt(param1.Text & "~" & poCode.Replace("'", "") & "~" & poPin & "~" & tStamp))
            Dim dr As SqlDataReader = GetDr("select * from dp")
            Dim sql As String = ""
            Do While dr.Read
                ' Reads columns 0 through 33 by position, so the dp rows must have at least 34
                ' columns in this order.
                For i As Integer = 0 To 33
                    ' A database null becomes the bare SQL keyword NULL rather than a quoted
                    ' value.
                    If IsDBNull(dr.Item(i)) Then
                        sql &= "NULL"
                    Else
                        Select Case i
                            ' These columns are emitted as quoted text with apostrophes stripped,
                            ' so a value cannot end the literal early.
                            Case 0, 1, 2, 3, 7, 8, 9, 10, 11, 12, 16, 20, 24, 28, 31, 33
                                sql &= "'" & dr.Item(i).replace("'", "") & "'"

                            Case 6, 26
                                ' Columns 6 and 26 are dates, written as quoted month-first
                                ' literals in the same form used on load.
                                sql &= "'" & CDate(dr.Item(i)).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "'"

                            Case Else
                                ' All remaining columns are appended as they stand, without
                                ' quotes.
                                sql &= dr.Item(i)

                        End Select
                    End If
                    ' Commas go only between values, so a row becomes a list such as
                    ' 'SB',101,NULL,… with no trailing comma.
                    If i < 33 Then
                        sql &= ","
                    End If
                Next
                ' Each record is encrypted on its own, giving one encrypted line per dp row after
                ' the header.
                sw.WriteLine(cr.Encrypt(sql))
                sql = ""

            Loop
            dr.Close()

        End Using

    End Sub

    ''' <summary>
    ''' Writes an unencrypted error file listing dp rows that have no balance.
    ''' </summary>
    Private Sub GennullFile()
        tcurdate = curdate.Substring(0, 2) & curdate.Substring(3, 2) & curdate.Substring(6, 4)
        ' Same naming as the encrypted file but with an .err extension.
        Using sw As New StreamWriter(File.Open(tponame.Replace("'", "") & "_" & poPin & "_2_4_3_ " & tStamp & "_" & tcurdate & ".err", FileMode.Create))
            sw.WriteLine(param1.Text & "~" & poCode.Replace("'", "") & "~" & poPin & "~" & tStamp)
            ' Selects only rows whose balance is null, returning scheme, account, certificate code
            ' and name, joined with "|".
            Dim dr As SqlDataReader = GetDr("select scheme_d,acctno,cc_d,name_d  from post.dbo.DP  where balance_d is null")
            Dim sql As String = ""
            Do While dr.Read
                For i As Integer = 0 To 3
                    If IsDBNull(dr.Item(i)) Then
                        sql &= "NULL"
                    Else
                        sql &= dr.Item(i)

                    End If
                    If i < 3 Then
                        sql &= "|"
                    End If
                Next
                sw.WriteLine(sql)
                sql = ""

            Loop
            dr.Close()

        End Using

    End Sub

    ''' <summary>
    ''' Writes an unencrypted error file listing ledger entries whose account and sequence number
    ''' pair occurs more than once.
    ''' </summary>
    Private Sub GennullFile1()
        tcurdate = curdate.Substring(0, 2) & curdate.Substring(3, 2) & curdate.Substring(6, 4)
        ' The "_4_3_ " part differs from GennullFile's name, so both error files can exist side by
        ' side.
        Using sw As New StreamWriter(File.Open(tponame.Replace("'", "") & "_" & poPin & "_4_3_ " & tStamp & "_" & tcurdate & ".err", FileMode.Create))
            sw.WriteLine(param1.Text & "~" & poCode.Replace("'", "") & "~" & poPin & "~" & tStamp)
            ' Builds a key of account, two spaces and sequence number. It keeps rows whose key is
            ' counted more than once, limits them to accounts with status o, ti, s, f or p in
            ' indexreg, and orders them so duplicate rows are adjacent.
            Dim dr As SqlDataReader = GetDr("select acctno,seqno,lotdate,transtype ,amount,balance from post.dcl.ledger where convert(varchar(10),acctno)+space(2) + CONVERT(varchar(10),seqno) in (select acseq from (select convert(varchar(10),acctno)+ space(2) + CONVERT(varchar(10),seqno) as acseq from post.dcl.ledger) a " & _
                                " group by acseq having COUNT(acseq) > 1 ) and acctno in (select acctno from post.dcl.indexreg where acstatus in ('o', 'ti','s','f','p')) order by acctno,seqno")
            Dim sql As String = ""
            Do While dr.Read
                ' Six columns per row (account, sequence, lot date, transaction type, amount,
                ' balance), joined with "|" and with NULL for missing values.
                For i As Integer = 0 To 5
                    If IsDBNull(dr.Item(i)) Then
                        sql &= "NULL"
                    Else
                        sql &= dr.Item(i)

                    End If
                    If i < 5 Then
                        sql &= "|"
                    End If
                Next
                sw.WriteLine(sql)
                sql = ""

            Loop
            dr.Close()

        End Using

    End Sub

    ''' <summary>
    ''' Fills post.dbo.dp one scheme at a time through ExecQry, with the wait screen shown
    ''' throughout. Rows get an empty cc_d for account schemes and a prefix plus suffix for
    ''' certificates.
    ''' </summary>
    Private Sub Prepare_Man_List()
        pgWheel.ShowWaitScreen("Initialising Tables")
        ' SB takes the indexreg accounts whose type is not SD, PA, MV or PP. Those four types go
        ' to SDS next, so each live indexreg account lands in exactly one of the two.
        Dim sqlstr As String = "insert into post.dbo.dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,actype_d,cc_d,man_ed) select " & _
        "'SB',acctno,rtrim(ltrim(name1)),rtrim(ltrim(addr1)),pincode1,opendate,actype,'','M' from dcl.indexreg a, dcl.default_po_name b"
        sqlstr &= " where actype not in ('SD','PA','MV','PP')  AND   acctno <> 0 and (acstatus in ('o', 'ti','s','f','p'))  and "
        ' The join to default_po_name forces database_default collation on both pocode columns so
        ' the comparison does not fail on differing collations.
        sqlstr &= "(a.pocode collate database_default = b.pocode collate database_default) order by acctno"


        ExecQry(sqlstr, "Live Accounts-M", "SB", 10000)

        sqlstr = "insert into post.dbo.dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,actype_d,cc_d,man_ed) select " & _
        "'SDS',acctno,rtrim(ltrim(name1)),rtrim(ltrim(addr1)),pincode1,opendate,actype,'','M' from dcl.indexreg a, dcl.default_po_name b"
        sqlstr &= " where actype  in ('SD','PA','MV','PP')  AND   acctno <> 0 and (acstatus in ('o', 'ti','s','f','p'))  and "
        sqlstr &= "(a.pocode collate database_default = b.pocode collate database_default) order by acctno"
        ExecQry(sqlstr, "Live Accounts-M", "SDS", 10000)

        ' RD accounts count as live when their remarks begin with New, discontinued or xfrd-in.
        sqlstr = "insert into post.dbo.dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,actype_d,cc_d,man_ed) select " & _
        "'RD',ACCTNO,rtrim(ltrim(name1)),rtrim(ltrim(addr1)),pincode1,opendate,actype,'','M' from dcl.rdindex a, dcl.default_po_name b"
        sqlstr &= " where acctno <> 0 and (remarks like 'New%' or remarks like 'discontinued%' or remarks like 'xfrd-in%') "
        sqlstr &= " and "
        sqlstr &= "(a.pocode collate database_default  = b.pocode collate database_default) order by acctno"
        ExecQry(sqlstr, "Live Accounts-M", "RD", 10000)


        sqlstr = "insert into post.dbo.dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,actype_d,cc_d,man_ed) select " & _
        "'MIS',ACCTNO,rtrim(ltrim(name1)),rtrim(ltrim(addr1)),pincode1,opendate,actype,'','M' from dcl.mindxreg  a, dcl.default_po_name b"
        ' MIS accounts count as live unless their remarks mark them closed, transferred out or
        ' claimed.
        sqlstr &= " where acctno <> 0 and (remarks not like 'closed%' and remarks not like 'xfrd-out%' and remarks not like 'claim%') "
        sqlstr &= " and "
        sqlstr &= "(a.pocode collate database_default = b.pocode collate database_default) order by acctno"
        ExecQry(sqlstr, "Live Accounts-M", "MIS", 10000)


        ' SCS joins both address lines, treating a null second line as empty. It sets tds_d to 'N'
        ' and keeps only open or transferred-in accounts that have at least one ledger entry.
        sqlstr = "insert into post.dbo.dp (scheme_d,acctno,name_d,addrs_d,pin_d,opendt_d,cc_d,tds_d,man_ed) select " & _
         "'SCS',ACCTNO,rtrim(ltrim(name1)),ltrim(RTRIM(ADDR1))+isnull(ltrim(RTRIM(addr2)),''),a.pincode as pincode,ibbdate,'','N','M' from dcl.scs_index a, dcl.default_po_name b"
        sqlstr &= " where acctno <> 0 and (acstatus in ('O','TI')) "
        sqlstr &= " and "
        sqlstr &= "(a.pocode collate database_default = b.pocode collate database_default) and acctno in (select distinct acctno from dcl.scs_ledger) order by acctno"
        ExecQry(sqlstr, "Live Accounts-M", "SCS", 10000)

        ' KVP and KVN both come from the same gardfile and binder tables and differ only in the
        ' transdate condition: KVP up to one fixed cutoff, KVN from a later one onward.
        sqlstr = "insert into post.dbo.dp (scheme_d,acctno,cc_d,man_ed)" & _
        "select 'KVP',SLNO,RTRIM(PREFIX)+RTRIM(CAST(SUFFIX AS CHAR)),'M' from dcl.kvp_gardfile where remarks not like 'TRANSFFERED%'" & _
        " and remarks not like 'TRANSFERRED%' and remarks not like 'DISCHARGED%' and remarks not like 'CANCELLED' and status <> 'X' and  " & _
        " transdate <= '11/30/2011' and slno  in (select slno from dcl.kvp_binder" & _
        " where (remarks like 'Purchased%' or remarks like 'xfr-in%' or remarks like 'xfrd as security%' or remarks like 'unpledged%' or remarks like 'xfrdassecurity%') " & _
        " and transdate <= '11/30/2011')" & vbTab & "order by slno"
        ExecQry(sqlstr, "Live Accounts-M", "KVP", 10000)

        sqlstr = "insert into post.dbo.dp (scheme_d,acctno,cc_d,man_ed)" & _
       "select 'KVN',SLNO,RTRIM(PREFIX)+RTRIM(CAST(SUFFIX AS CHAR)),'M' from dcl.kvp_gardfile where remarks not like 'TRANSFFERED%'" & _
       " and remarks not like 'TRANSFERRED%' and remarks not like 'DISCHARGED%' and remarks not like 'CANCELLED' and status <> 'X' and" & _
       " transdate >= '11/18/2014' and slno  in (select slno from dcl.kvp_binder" & _
       " where (remarks like 'Purchased%' or remarks like 'xfr-in%' or remarks like 'xfrd as security%' or remarks like 'unpledged%' or remarks like 'xfrdassecurity%')" & _
       " and transdate >= '11/18/2014')" & vbTab & "order by slno"
        ExecQry(sqlstr, "Live Accounts-M", "KVN", 10000)

        ' NS8 certificates come from nsc_gardfile, filtered on remarks and status and on presence
        ' in nsc_binder.
        sqlstr = "insert into post.dbo.dp (scheme_d,acctno,cc_d,man_ed)" & _
        "select 'NS8',SLNO,RTRIM(PREFIX)+RTRIM(CAST(SUFFIX AS CHAR)),'M' from dcl.nsc_gardfile " & _
        "where remarks not like 'TRANSFFERED%' and remarks not like 'TRANSFERRED%' and remarks not like 'DISCHARGED%' " & _
        "and remarks not like 'CANCELLED'  and  status <> 'X' and slno  in (select slno from dcl.nsc_binder" & _
        " where remarks like 'Purchased%' or  remarks like 'xfr-in%'" & _
        " or remarks like 'xfrd as security%' or remarks like 'unpledged%' or remarks   like 'xfrdassecurity%') order by slno"
        ExecQry(sqlstr, "Live Accounts-M", "NSC", 10000)

        sqlstr = "insert into post.dbo.dp (scheme_d,acctno,name_d,opendt_d,actype_d,cc_d,man_ed) select " & _
        "'N92',ACCTNO,rtrim(ltrim(name)),opendate,acttype,'','M' from dcl.nss_indexreg a, dcl.default_po_name b"
        sqlstr &= " where acctno <> 0 and (actstatus in ('O', 'TI')) and (a.pocode = b.pocode) and acctno in (select distinct acctno from dcl.nss_ledger) order by acctno"
        ExecQry(sqlstr, "Live Accounts-M", "N92", 0)
        ' With tdisc = 1, data from the manual discontinued-scheme tables is added as well.
        If tdisc = 1 Then

            ' N87 names are cut to 20 characters after trimming.
            sqlstr = "insert into post.dbo.dp (scheme_d,acctno,name_d,opendt_d,actype_d,cc_d,man_ed) select " & _
                    "'N87',ACCTNO,left(rtrim(ltrim(name)),20),opendate,acttype,'','M' from dcl.manual_nss87_indexreg a, dcl.default_po_name b"
            sqlstr &= " where acctno <> 0 and (actstatus in ('O', 'TI')) and (a.pocode collate database_default = b.pocode collate database_default) and acctno in (select distinct acctno " & _
                " from dcl.manual_nss87_ledger) order by acctno"
            ExecQry(sqlstr, "Live Accounts-M", "N87", 0)

            ' Picks each account's row with the highest seqno in the manual ledger as its current
            ' balance and keeps non-DS open or transferred-in accounts. It then maps each new
            ' account number to the old one by scheme, so dp stores the old number.
            sqlstr = "insert into post.dbo.dp (scheme_d,acctno,balance_d,cc_d,man_ed) select a.scheme as scheme,oldacctno, balance,'','M' from " & _
        "(select SCHEME,A.ACCTNO AS ACCTNO,balance  from " & _
        "(select a.acctno as acctno, balance from (select acctno,balance,seqno " & _
        " from dcl.manual_sbdisc_ledger ) a, "
            sqlstr &= " (select acctno,MAX(seqno) as seqno from dcl.manual_sbdisc_ledger " & _
                    "group by acctno) b  where a.acctno = b.acctno and  a.seqno = b.seqno ) a, " & _
          "(select acctno,scheme from dcl.manual_sbdisc_indexreg where  scheme <> 'DS' and  actstatus in ('O','TI')) b " & _
          "  where a.acctno = b.acctno) a , "
            sqlstr &= " (select scheme,oldacctno,newacctno from dcl.manual_sbdisc_oldacctno_newacctno ) b " & _
          "  where a.acctno = b.newacctno  and a.scheme = b.scheme"
            ExecQry(sqlstr, "Live Accounts-M", "Discontinue1", 0)

            ' Same latest-balance and old-number mapping for scheme DS. It also stores open date,
            ' name and account type (into mode_d) and marks Man_type 'DS'.
            sqlstr = "insert into post.dbo.dp (scheme_d,acctno,balance_d,cc_d,man_ed,opendt_d,name_d,mode_d,Man_type) select a.scheme as scheme,oldacctno, balance,'','M',opendate, name,acttype,'DS'  from " & _
        "(select scheme,A.ACCTNO AS ACCTNO,balance,opendate, name,acttype " & _
        "   from" & _
        "   (select a.acctno as acctno, balance from (select acctno,balance,seqno " & _
        " from dcl.manual_sbdisc_ledger) a, "
            sqlstr &= " (select acctno,MAX(seqno) as seqno from dcl.manual_sbdisc_ledger" & _
               " group by acctno ) b  where a.acctno = b.acctno and   a.seqno = b.seqno ) a, " & _
         "(select acctno,scheme,name,acttype,opendate  from dcl.manual_sbdisc_indexreg where scheme = 'DS' and actstatus in ('O','TI')) b " & _
         "   where a.acctno = b.acctno) a ," & _
         "  (select scheme,oldacctno,newacctno from dcl.manual_sbdisc_oldacctno_newacctno ) b   "
            sqlstr &= " where (a.acctno = b.newacctno And a.scheme = b.scheme)"

            ExecQry(sqlstr, "Live Accounts-M", "Discontinue2", 0)
        End If

        ' With tnscix = 1, NS9 certificates from the nscix tables are added under the same remark
        ' and status filters as NS8.
        If tnscix = 1 Then
            sqlstr = "insert into post.dbo.dp (scheme_d,acctno,cc_d,man_ed)" & _
                     "select 'NS9',SLNO,RTRIM(PREFIX)+RTRIM(CAST(SUFFIX AS CHAR)),'M' from dcl.nscix_gardfile" & _
                     " where remarks not like 'TRANSFFERED%' and remarks not like 'TRANSFERRED%' and remarks not like 'DISCHARGED%' and remarks not like 'CANCELLED' " & _
                     " and status <> 'X' and slno  in (select slno from dcl.nscix_binder" & _
                     " where remarks like 'Purchased%' or remarks like 'xfr-in%' or remarks like 'xfrd as security%' or remarks like 'unpledged%' " & _
                     " or remarks like 'xfrdassecurity%') order by slno"
            ExecQry(sqlstr, "Live Accounts-M", "NSCIX", 10000)
        End If
        pgWheel.CloseWaitScreen()

    End Sub

End Class
