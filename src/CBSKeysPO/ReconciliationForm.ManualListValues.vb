' Fills the derived columns of post.dbo.DP for rows marked man_ed = 'M' by running a long, fixed
' series of UPDATE statements through ExecQry, one block per SCHEME_D code. Most statements pull
' one value per account from DCL tables through a correlated scalar subquery matched on the
' account or serial number. Order matters throughout, because later statements read columns set by
' earlier ones: MODE_D feeds Hold_D, OpenDt_D feeds DLT_D, Pledge_D and Balance_D, and the month
' count feeds the RD balance. The tdisc and tnscix flags decide whether two optional blocks run.
' monthEnd, nxtWDay and nxDay are spliced into the SQL text as they stand.
Imports System.Data.SqlClient


Imports System.Data.OleDb


Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates


Partial Public Class ReconciliationForm
    Inherits System.Windows.Forms.Form

    'MDE 
    Private Sub Gen_Man_ListVals()

        ' The wait screen stays up for the whole run and is closed only by the last statement of
        ' the method, so every ExecQry call below runs inside it in the written order. Each call
        ' passes the SQL text, two text labels naming the block and the step, and a number.
        pgWheel.ShowWaitScreen("Generating List of Live Accounts for MDE")

        'Trace Code while debugging
        StopTrace()

        '*****************************************SB&SDS
        ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE  ACCTNO collate database_default=post.dbo.dp.acctno collate database_default AND SCHEME='SB' AND STATUS='R') WHERE  man_ed = 'M' and SCHEME_D in ('SB','SDS')", "M_GenList(SB)", "Nomn.Regn.", 10000)
        ' Like the nominee-number step just above, this runs for SB and SDS rows alike. The
        ' nominee-number step uses a scalar DISTINCT subquery, so each account may have only one
        ' distinct registered nominee number or SQL Server rejects the statement. Here, GROUP BY
        ' ACCTNO makes the count subquery return no row, and so NULL rather than 0, for an account
        ' with no STATUS='R' nominee. Two registered rows give 2. The collate clauses put both
        ' sides of the cross-database account comparison in the default collation so the
        ' comparison does not raise a collation conflict.
        ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO collate database_default =post.dbo.dp.acctno  collate database_default AND SCHEME='SB' AND STATUS='R' GROUP BY ACCTNO) WHERE  man_ed = 'M' and  SCHEME_D in ('SB','SDS')", "M_GenList(SB)", "Nomn.Count", 10000)
        ' The CASE keeps only 'S' and 'F'. Any other ACSTATUS becomes an empty string, while an
        ' account with no INDEXREG row gets NULL rather than ''.
        ExecQry("UPDATE post.dbo.DP SET Status_D=(SELECT CASE ACSTATUS WHEN 'S' THEN 'S' WHEN 'F' THEN 'F' ELSE '' END FROM DCL.INDEXREG WHERE ACCTNO =post.dbo.dp.acctno ) WHERE  man_ed = 'M' and SCHEME_D in ('SB','SDS')", "M_GenList(SB)", "Status", 5000)
        ' Account types are folded into three modes: 'JA' stays 'JA'; 'JB', 'NJ' and 'BJ' become
        ' 'JB'; anything else, e.g. 'XX', becomes 'S'. Both Hold_D steps below read this column,
        ' so it must be set first.
        ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' WHEN 'NJ' THEN 'JB' WHEN 'BJ' THEN 'JB' ELSE 'S'  END FROM DCL.INDEXREG WHERE ACCTNO  =post.dbo.dp.acctno ) WHERE  man_ed = 'M' and SCHEME_D in ('SB','SDS')", "M_GenList(SB)", "Account Type", 0)
        ' Overrides the mode just computed, so it must come after the CASE step. It reads ACTYPE_D
        ' already present on the DP row and switches to 'JB' only when the INDEXREG row is 'PN'
        ' with a second name longer than three characters after trailing spaces are trimmed. A
        ' name2 of 'AB  ' has a trimmed length of 2 and leaves MODE_D unchanged.
        ExecQry("UPDATE post.dbo.DP SET MODE_D='JB' WHERE  man_ed = 'M' and SCHEME_D in ('SB','SDS') AND ACTYPE_D='PN' and Acctno  in (select Acctno   from dcl.indexreg where actype='PN' and name2 is not null and LEN(rtrim(name2))>3)", "M_GenList(SB)", "Mode of Operation", 0)
        ' The holder count comes only from MODE_D: 1 for 'S', 2 for any other value. A row whose
        ' MODE_D is NULL matches neither 'S' nor <>'S', so it keeps whatever Hold_D it already
        ' had.
        ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE  man_ed = 'M' and SCHEME_D in ('SB','SDS') AND MODE_D='S'", "M_GenList(SB)", "Account Holders(1)", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE  man_ed = 'M' and SCHEME_D in ('SB','SDS') AND MODE_D<>'S'", "M_GenList(SB)", "Account Holders(2)", 0)
        ' ChqBk_D ends up as 1 or NULL and never 0. The two cheque-count steps after it touch only
        ' rows where it is 1, so this step must run first.
        ExecQry("UPDATE post.dbo.DP SET ChqBk_D=(select 1 from dcl.indexreg WHERE Acctno  =post.dbo.dp.acctno  and chqacct='Y') WHERE  man_ed = 'M' and SCHEME_D in ('SB','SDS')", "M_GenList(SB)", "Cheque Accounts", 0)
        ' Counts distinct cheque numbers with status 'N', leaving out a cheque when a later-issued
        ' row for the same cheque and account has status 'S'. For example, cheque 101 'N' then
        ' later 'S' is skipped, and cheque 102 with only an 'N' row is counted, giving 1.
        ExecQry("UPDATE post.dbo.DP SET UnChq_D=(select count(DISTINCT chqno) from dcl.chqreg c where chqstatus in ('N') and acctno  =post.dbo.dp.acctno  and chqno not in (select distinct chqno from dcl.chqreg where chqstatus='S' and issuedate>c.issuedate and acctno  = post.dbo.dp.acctno )) WHERE  man_ed = 'M' and SCHEME_D in ('SB','SDS') AND CHQBK_D=1", "M_GenList(SB)", "Unused Cheques", 0)
        ' Mirror of the unused-cheque count: a cheque with status 'S' is counted unless a
        ' later-issued row for it has status 'N'. With the same rows as the example above, cheque
        ' 101 is counted here and the result is 1.
        ExecQry("UPDATE post.dbo.DP SET StChq_D=(select count(DISTINCT chqno) from dcl.chqreg c where chqstatus in ('S') and acctno  =post.dbo.dp.acctno  and chqno not in (select distinct chqno from dcl.chqreg where chqstatus='N' and issuedate>c.issuedate and acctno  = post.dbo.dp.acctno )) WHERE  man_ed = 'M' and SCHEME_D in ('SB','SDS') AND CHQBK_D=1", "M_GenList(SB)", "Stopped Cheques", 0)
        'run these stmts at post
        '******************Update the transdate for the kvp
        ExecQry("update  dcl.nsc_gardfile set transdate = b.bitransdate from dcl.nsc_gardfile a inner join (select prefix,suffix,bitransdate  from (select  slno as bislno,transdate as bitransdate from dcl.nsc_binder  )  a inner join (select prefix,suffix,slno as gaslno,transdate  as gatransdate from dcl.nsc_gardfile ) b  on a.bislno  = b.gaslno where bitransdate <> gatransdate ) b on a.prefix = b.prefix and a.suffix = b.suffix", "KVP Update", "Updation", 0)
        ' This statement and the one before it copy transdate from the binder row with the same
        ' serial into the gardfile rows, matched back by prefix and suffix. Only rows whose two
        ' dates differ are changed, so running them again changes nothing. They must run before
        ' the KVP and KVN blocks, which read gardfile.transdate for open dates and compare it to
        ' OPENDT_D.
        ExecQry("update  dcl.kvp_gardfile set transdate = b.bitransdate from dcl.kvp_gardfile a inner join (select prefix,suffix,bitransdate  from (select  slno as bislno,transdate as bitransdate from dcl.kvp_binder  )  a inner join (select prefix,suffix,slno as gaslno,transdate  as gatransdate from dcl.kvp_gardfile ) b  on a.bislno  = b.gaslno where bitransdate <> gatransdate ) b on a.prefix = b.prefix and a.suffix = b.suffix", "NSC Update", "Updation", 0)

        ' COUNT without GROUP BY returns 0, not NULL, when no ledger row is newer than the fixed
        ' LOTDATE literal. Only rows after that cut-off count toward the history figure.
        ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM DCL.LEDGER WHERE ACCTNO =post.dbo.dp.acctno  AND LOTDATE>'03/31/2011') WHERE  man_ed = 'M' and SCHEME_D in ('SB','SDS')", "M_GenList(SB)", "History", 5000)
        ' The latest ibbdate in the ledger becomes DLT_D. An account with no ledger rows gets NULL
        ' here, and the next step replaces that with the open date, so these two must stay in this
        ' order.
        ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(ibbdate) FROM DCL.LEDGER where acctno =post.dbo.dp.acctno  ) where man_ed = 'M' and SCHEME_D in ('SB','SDS')", "M_GenList(SB)", "DLT", 10000)
        ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'M' and SCHEME_D in ('SB','SDS') AND DLT_D IS NULL", "M_GenList(SB)", "DLT / OpenDate", 0)
        ' Picks the BALANCE of the last posting: first the latest LOTDATE for the account, then
        ' the highest SEQNO on that date. With rows (day 1, seq 5, 900), (day 10, seq 6, 1200) and
        ' (day 10, seq 7, 1000), the result is 1000. With no ledger rows the balance becomes NULL.
        ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT BALANCE FROM DCL.LEDGER WHERE ACCTNO =post.dbo.dp.acctno   AND SEQNO IN (SELECT MAX(SEQNO) FROM DCL.LEDGER WHERE ACCTNO  =post.dbo.dp.acctno  AND LOTDATE IN (SELECT MAX(LOTDATE) FROM DCL.LEDGER WHERE ACCTNO=post.dbo.dp.acctno collate database_default))) WHERE man_ed = 'M' and SCHEME_D in ('SB','SDS')", "M_GenList(SB)", "Balance", 10000)
        ' A scalar subquery, so each SB or SDS account may map to at most one job card. An account
        ' without a job card gets NULL.
        ExecQry("UPDATE post.dbo.DP SET JC_D=(SELECT JOBCARDNO FROM DCL.nregs_jobcard_acctno WHERE ACCTNO  = post.dbo.dp.acctno  AND SCHEME_D in ('SB','SDS')) WHERE man_ed = 'M' and SCHEME_D in ('SB','SDS')", "M_GenList(SB)", "Jobcards", 5000)
        ' Minor_D ends up as 1 or NULL. The clean-up at the end of the method reads this flag to
        ' clear nominee data, so every Minor_D step has to run before that clean-up.
        ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT 1 FROM DCL.INDEXREG WHERE Acctno  = post.dbo.dp.acctno  AND minor='Y') WHERE man_ed = 'M' and SCHEME_D in ('SB','SDS')", "M_GenList(SB)", "Minor Accounts", 0)
        StopTrace()
        '*****************************************RD
        ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO collate database_default  = post.dbo.dp.acctno collate database_default AND SCHEME='RD' AND STATUS='R') WHERE man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Nomn.Regn.", 10000)
        ' The RD nominee steps work like the SB ones but filter NOMINEEINFO on SCHEME='RD'. The
        ' count is again NULL, not 0, when no nominee is registered.
        ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO collate database_default = post.dbo.dp.acctno collate database_default AND SCHEME='RD' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Nomn.Count", 10000)
        ' Discont_D is 'Y' only when REMARKS is exactly 'DISCONTINUED', 'N' for any other remark,
        ' and NULL when the account has no rdindex row. A later step can still raise it to 'Y'
        ' from the default count.
        ExecQry("UPDATE post.dbo.DP SET Discont_D=(SELECT CASE REMARKS WHEN 'DISCONTINUED' THEN 'Y' ELSE 'N' END FROM dcl.rdindex WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Status", 0)
        ' The RD mapping is narrower than the SB one: only 'JA' and 'JB' are kept, and every other
        ' ACTYPE, including 'NJ' and 'BJ', becomes 'S'.
        ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' ELSE 'S'  END FROM dcl.rdindex WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Mode of Operation", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'M' and SCHEME_D='RD' AND MODE_D='S'", "M_GenList(RD)", "Account Holders(1)", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'M' and SCHEME_D='RD' AND MODE_D<>'S'", "M_GenList(RD)", "Account Holders(2)", 0)
        ' Unlike the SB history, this counts every rdjrnl row for the account, with no date
        ' cut-off. The result is 0 when there are none.
        ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM dcl.rdjrnl WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "History", 5000)
        ' Takes the latest journal LOTDate. Accounts with no journal rows stay NULL until the
        ' open-date fallback that follows.
        ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(LOTDate) FROM dcl.rdjrnl where acctno=post.dbo.dp.acctno) where man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "DLT", 10000)
        ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'M' and SCHEME_D='RD' AND DLT_D IS NULL", "M_GenList(RD)", "DLT / OpenDate", 0)
        ' Interim value: Balance_D briefly holds the highest month count paid, and the next
        ' statement turns it into an amount. These two must stay together and in this order.
        ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT MAX(MNTHCNT) FROM dcl.rdjrnl WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Balance", 10000)
        ' The product reads BALANCE_D, which the previous step has just set to the highest
        ' MNTHCNT, and multiplies it by the monthly deposit. For example, 14 months at a MNTHLYDEP
        ' of 500 gives 7000. An account with no journal rows keeps NULL, because NULL times
        ' anything is NULL.
        ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT BALANCE_D*MNTHLYDEP FROM DCL.RDINDEX WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Balances", 10000)
        ' LinkAC_D is set to the account's own number when rdmisc has a transtype 'L' row for it
        ' and no row remarked 'Paid fully'. Otherwise it is NULL. The LoanBalance step at the end
        ' of this block acts only on non-NULL values.
        ExecQry("UPDATE post.dbo.DP SET LinkAC_D=(select distinct acctno from dcl.rdmisc where transtype='L' and ACCTNO=post.dbo.dp.acctno and acctno not in (select acctno from dcl.rdmisc where remarks='Paid fully') ) WHERE man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Loans", 5000)
        ' Default months are the months from opening to monthEnd minus the highest month count
        ' paid. For example, 30 months elapsed with MNTHCNT 26 gives 4. monthEnd is spliced into
        ' the SQL as text, so it must already be a valid SQL date expression, such as a quoted
        ' literal. An account with no journal rows gets NULL.
        ExecQry("UPDATE post.dbo.DP SET Dflt_D=(select datediff(m,opendt_D," & monthEnd & ")-(select max(mnthcnt) from dcl.rdjrnl where acctno=post.dbo.dp.acctno)) WHERE man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Default", 5000)
        ' Clamps a negative result, which comes from paying ahead, to 0. For example, 24 months
        ' elapsed with 25 paid gives -1, which becomes 0.
        ExecQry("UPDATE post.dbo.DP SET Dflt_D=0 WHERE DFLT_D<0 AND man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Defaults", 0)
        ' Touches only rows the default step left NULL. Since the expression is the same, such
        ' rows stay NULL when the account has no journal rows or no open date.
        ExecQry("UPDATE post.dbo.DP SET dflt_d=(select (datediff(m,opendt_d," & monthEnd & ")-(select max(mnthcnt) from dcl.rdjrnl where acctno=post.dbo.dp.acctno))) where man_ed = 'M' and scheme_d='RD' and dflt_d is null", "M_GenList(RD)", "Discontinued", 0)
        ' More than five months in default sets 'Y': a value of 6 flips the flag and 5 does not.
        ' This overrides the 'N' taken from rdindex. A NULL Dflt_D does not match, so the flag
        ' stays as it was.
        ExecQry("UPDATE post.dbo.DP SET Discont_D='Y' WHERE DFLT_D>5 AND man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Discontinued", 5000)
        ' Stores the from-account of a standing instruction that targets this RD account, and
        ' needs at most one such instruction per account. Rows whose Discont_D is NULL are skipped
        ' as well as 'Y' rows, because comparing NULL with <> is never true.
        ExecQry("UPDATE post.dbo.DP SET SIAc_D=(SELECT FACCTNO FROM DCL.SI_REG WHERE TACCTYPE='RD' AND TACCTNO  = post.dbo.dp.acctno     ) WHERE man_ed = 'M' and SCHEME_D='RD' and discont_D<>'Y'", "M_GenList(RD)", "SI Links", 5000)
        ' Sets Minor_D to 1 for minors and to NULL for everyone else.
        ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT 1 FROM DCL.rdindex WHERE Acctno=post.dbo.dp.acctno AND minor='Y') WHERE man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Minors", 5000)
        ' Depends on LinkAC_D from the loan step above. It returns the rdmisc balance at the
        ' highest seqno among the account's 'L' rows with a positive balance. For example, 'L'
        ' rows at seqno 3 (balance 2000) and seqno 8 (balance 500) give 500.
        ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(select balance from dcl.rdmisc where acctno=post.dbo.dp.acctno and seqno= (select max(seqno) from dcl.rdmisc where acctno=post.dbo.dp.acctno and balance > 0 and transtype = 'L' )) where man_ed = 'M' and scheme_D='RD' and linkac_d is not null", "M_GenList(RD)", "LoanBalance", 5000)

        StopTrace()
        '*****************************************Mis
        ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO  collate database_default = post.dbo.dp.acctno  collate database_default  AND SCHEME='MIS' AND STATUS='R') WHERE man_ed = 'M' and SCHEME_D='MIS'", "M_GenList(MIS)", "Nomn.Regn.", 5000)
        ' The MIS nominee steps filter on SCHEME='MIS' and follow the same NULL-not-0 rule for
        ' accounts with no registered nominee.
        ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO  collate database_default  = post.dbo.dp.acctno  collate database_default  AND SCHEME='MIS' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'M' and SCHEME_D='MIS'", "M_GenList(MIS)", "Nomn.Count", 5000)
        ' Same mode folding as RD, read from mindxreg: only 'JA' and 'JB' survive, and every other
        ' type becomes 'S'.
        ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' ELSE 'S'  END FROM dcl.mindxreg WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='MIS'", "M_GenList(MIS)", "Mode of Operation", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'M' and SCHEME_D='MIS' AND MODE_D='S'", "M_GenList(MIS)", "Account Holders(1)", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'M' and SCHEME_D='MIS' AND MODE_D<>'S'", "M_GenList(MIS)", "Account Holders(2)", 0)
        ' Counts mledger rows after a fixed transdate cut-off. The result is 0 when none exist.
        ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM dcl.mledger WHERE ACCTNO=post.dbo.dp.acctno and transdate>'03/31/2006') WHERE man_ed = 'M' and SCHEME_D='MIS'", "M_GenList(MIS)", "History", 5000)
        ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(TRANSDATE) FROM dcl.mledger where acctno=post.dbo.dp.acctno) where man_ed = 'M' and SCHEME_D='MIS'", "M_GenList(MIS)", "DLT", 10000)
        ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'M' and SCHEME_D='MIS' AND DLT_D IS NULL", "M_GenList(MIS)", "DLT / OpenDate", 0)
        ' For MIS the balance is the DEPOSIT recorded on the index row, not a ledger balance.
        ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT DEPOSIT FROM dcl.mindxreg WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='MIS'", "M_GenList(MIS)", "Balance", 5000)
        ' Unlike the RD block, this matches the MIS account as the source (FACCTNO), so SIAc_D
        ' holds the target account number.
        ExecQry("UPDATE post.dbo.DP SET SIAc_D=(SELECT TACCTNO FROM DCL.SI_REG WHERE FACCTYPE='MIS' AND FACCTNO   = post.dbo.dp.acctno   ) WHERE man_ed = 'M' and SCHEME_D='MIS'", "M_GenList(MIS)", "SI Links", 5000)
        ' Accounts with a highest MNTHCNT above 71, that is 72 or more months already credited,
        ' get 0. Every later interest step requires UnpdInt_D IS NULL, so these rows are excluded
        ' from them. The man_ed filter sits only inside the account subquery.
        ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=0 WHERE SCHEME_D='MIS' AND Acctno IN (SELECT Acctno FROM DCL.MLEDGER WHERE ACCTNO IN (SELECT ACCTNO FROM POST.DBO.DP WHERE man_ed = 'M' and SCHEME_D='MIS') GROUP BY Acctno HAVING MAX(MNTHCNT)>71)", "M_GenList(MIS)", "Interest Due(1)", 5000)
        'for one month closing after 7 years 11 months. eg interest calculated for 85 months and closed in 86th month    
        ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(SELECT (DATEDIFF(MONTH,opendate," & nxtWDay & " )-1-totmonth)*INTEREST FROM DCL.mindxreg M,(select ACCTNO,MAX(mnthcnt) as totmonth from dcl.mledger group by acctno) L WHERE M.acctno=L.acctno AND M.acctno=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='MIS' AND UnpdInt_D IS NULL AND DAY(opendt_D)>" & nxDay & " AND DATEDIFF(MONTH,opendt_d," & nxtWDay & " )<73", "M_GenList(MIS)", "Interest Due(2)", 10000)
        ' The open day of month is compared with nxDay, and the months from opening to nxtWDay are
        ' reduced by the months already credited. With 20 months elapsed, 17 credited and INTEREST
        ' 100: an open day later than nxDay gives (20-1-17)*100 = 200 in the step above, and an
        ' earlier one gives (20-17)*100 = 300 here. nxtWDay must be valid SQL date text and nxDay
        ' a number, because both are spliced in verbatim.
        ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(SELECT (DATEDIFF(MONTH,opendate," & nxtWDay & " )-totmonth)*INTEREST FROM DCL.mindxreg M,(select ACCTNO,MAX(mnthcnt) as totmonth from dcl.mledger group by acctno) L WHERE M.acctno=L.acctno AND M.acctno=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='MIS' AND UnpdInt_D IS NULL AND DAY(opendt_D)<" & nxDay & "  AND DATEDIFF(MONTH,opendt_d," & nxtWDay & " )<73", "M_GenList(MIS)", "Interest Due(3)", 10000)
        ' When the open day equals nxDay, one month is subtracted, as in the later-day case:
        ' (20-17-1)*100 = 200. The next statement caps accounts past 71 elapsed months at
        ' (72-totmonth)*INTEREST. A 72-month account matches both ranges, and the IS NULL guard
        ' lets whichever step runs first win.
        ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(SELECT (DATEDIFF(MONTH,opendate," & nxtWDay & " )-totmonth-1)*INTEREST FROM DCL.mindxreg M,(select ACCTNO,MAX(mnthcnt) as totmonth from dcl.mledger group by acctno) L WHERE M.acctno=L.acctno AND M.acctno=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='MIS' AND UnpdInt_D IS NULL AND DAY(opendt_d)=" & nxDay & "  AND DATEDIFF(MONTH,opendt_d," & nxtWDay & " )<73", "M_GenList(MIS)", "Interest Due(4)", 10000)
        'for accounts with maturity open beyond 7 years.
        ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(SELECT (72-totmonth)*INTEREST FROM DCL.mindxreg M,(select ACCTNO,MAX(mnthcnt) as totmonth from dcl.mledger group by acctno) L WHERE M.acctno=L.acctno AND M.acctno=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='MIS' AND UnpdInt_D IS NULL AND DATEDIFF(MONTH,opendt_d," & nxtWDay & " )>71", "M_GenList(MIS)", "Interest Due(5)", 5000)
        ' Sets Minor_D to 1 for minors and NULL otherwise. It runs after the interest steps, but
        ' it must still come before the clean-up at the end of the method.
        ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT 1 FROM DCL.mindxreg WHERE Acctno=post.dbo.dp.acctno AND minor='Y') WHERE man_ed = 'M' and SCHEME_D='MIS'", "M_GenList(MIS)", "Minors", 5000)

        StopTrace()
        '*****************************************SCS
        ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO collate database_default=post.dbo.dp.acctno collate database_default AND SCHEME='SCS' AND STATUS='R') WHERE man_ed = 'M' and SCHEME_D='SCS'", "M_GenList(SCS)", "Nomn.Regn.", 5000)
        ' Nominee steps for SCS use SCHEME='SCS' and return NULL, not 0, when no nominee is
        ' registered.
        ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO collate database_default=post.dbo.dp.acctno collate database_default AND SCHEME='SCS' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'M' and SCHEME_D='SCS'", "M_GenList(SCS)", "Nomn.Count", 5000)
        ' Mode folding from SCS_INDEX: 'JA' and 'JB' are kept, and anything else becomes 'S'.
        ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' ELSE 'S'  END FROM dcl.SCS_INDEX WHERE ACCTNO  =post.dbo.dp.acctno ) WHERE man_ed = 'M' and SCHEME_D='SCS'", "M_GenList(SCS)", "Mode of Operation", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'M' and SCHEME_D='SCS' AND MODE_D='S'", "M_GenList(SCS)", "Account Holders(1)", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'M' and SCHEME_D='SCS' AND MODE_D<>'S'", "M_GenList(SCS)", "Account Holders(2)", 0)
        ' History counts SCS_LEDGER rows with a withdraw_on after a fixed cut-off. The result is 0
        ' when none exist.
        ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM dcl.SCS_LEDGER WHERE ACCTNO  = post.dbo.dp.acctno  and withdraw_on>'03/31/2005') WHERE man_ed = 'M' and SCHEME_D='SCS'", "M_GenList(SCS)", "History", 5000)
        ' The GROUP BY makes the subquery return no row, and so NULL, when the account has no
        ' dated withdrawal. The next step then falls back to the open date.
        ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(withdraw_on) FROM dcl.SCS_LEDGER where acctno  = post.dbo.dp.acctno AND WITHDRAW_ON IS NOT NULL GROUP BY ACCTNO) where man_ed = 'M' and SCHEME_D='SCS'", "M_GenList(SCS)", "DLT", 10000)

        ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'M' and SCHEME_D='SCS' AND DLT_D IS NULL", "M_GenList(SCS)", "DLT / OpenDate", 0)
        ' The SCS balance is the deposit amount on the index row.
        ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT DEPAMT FROM dcl.SCS_INDEX WHERE ACCTNO  = post.dbo.dp.acctno ) WHERE man_ed = 'M' and SCHEME_D='SCS'", "M_GenList(SCS)", "Balance", 5000)
        ' Adds up withdraw amounts whose draw_status is 'N' and whose eligible_date falls before
        ' nxtWDay. For example, 2000 'N' eligible earlier, 2000 'N' eligible later and 2000 'Y'
        ' give 2000. An account with nothing due gets NULL, which the next step turns into 0.
        ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(SELECT SUM(withdraw) FROM DCL.scs_ledger WHERE draw_status='N' and eligible_date<" & nxtWDay & "  AND Acctno  =post.dbo.dp.acctno  GROUP BY ACCTNO) WHERE man_ed = 'M' and SCHEME_D='SCS' ", "M_GenList(SCS)", "Unpaid_1", 0)
        ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=0 WHERE UnpdInt_D IS NULL AND man_ed = 'M' and SCHEME_D='SCS'", "M_GenList(SCS)", "Unpaid_2", 0)
        ' PAN_D is filled only when the index row's DOCTYPE is 'PAN'. Otherwise it is NULL.
        ExecQry("UPDATE post.dbo.DP SET PAN_D=(SELECT DOCNO FROM DCL.scs_index WHERE ACCTNO  = post.dbo.dp.acctno  AND DOCTYPE='PAN') WHERE man_ed = 'M' and SCHEME_D='SCS'", "M_GenList(SCS)", "Pan No", 0)
        ''*****************************************TD
        ''MOVED TO L3.9.3.BAS AS ITS RUN NOT ON L3.5.DBF BUT ON ITSELF AT POST


        StopTrace()
        '*****************************************KVP
        StopTrace()
        ' The KVP block reads only binder and gardfile rows dated on or before a fixed cut-off.
        ' The KVN block below reads the same tables for rows on or after a later cut-off and
        ' writes to SCHEME_D='KVN' rows. Name_D comes from NAME1 of the binder row whose SLNO
        ' equals the DP account number.
        ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT NAME1 FROM dcl.KVP_BINDER WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default  and transdate <='11/30/2011') WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "Name", 5000)
        ' The open date is a gardfile transdate for this serial whose remarks start with one of
        ' the listed prefixes. For example, a remark 'PLEDGED ON ...' matches 'PLEDGED%'. This
        ' value must be set before the DLT, pledge and balance steps, which all compare against
        ' OPENDT_D.
        ExecQry("UPDATE post.dbo.DP SET OpenDt_D=(SELECT top 1 transdate FROM dcl.kvp_gardfile WHERE  transdate <='11/30/2011' and SLNO collate database_default =post.dbo.dp.acctno  collate database_default and (remarks like'PURCHASED%' or remarks like 'UNPLEDGED%' or remarks like 'Original%' or remarks like 'PLEDGED%' or remarks like 'DUPLICATE%')) WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "OpenDate", 5000)
        ' Address and pin come from kvp_addrbook by account number. The address is trimmed on both
        ' sides.
        ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(Addr1))  FROM dcl.kvp_addrbook WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "Address", 5000)
        ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM dcl.kvp_addrbook  WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "Pin", 5000)
        ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default AND SCHEME='KVP' AND STATUS='R') WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "Nomn.Regn.", 5000)
        ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default AND SCHEME='KVP' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "Nomn.Count", 5000)
        ' ACTYPE_D is taken from the binder, and the next step copies it straight into MODE_D with
        ' no folding. Hold_D is therefore 1 only when the raw binder type is exactly 'S'.
        ExecQry("UPDATE post.dbo.DP SET ACTYPE_D=(SELECT top 1 ACTYPE FROM dcl.KVP_BINDER WHERE   transdate <='11/30/2011' and  SLNO collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "Account Type", 5000)
        ExecQry("UPDATE post.dbo.DP SET MODE_D=actype_d WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "Mode of Operation", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'M' and SCHEME_D='KVP' AND MODE_D='S'", "M_GenList(KVP)", "Account Holders(1)", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'M' and SCHEME_D='KVP' AND MODE_D<>'S'", "M_GenList(KVP)", "Account Holders(2)", 0)
        ' Certificates have no transaction history here, so the last-transaction date is simply
        ' the open date just computed.
        ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "DLT", 0)
        ' Pledge_D is 1 when a 'PLEDGED' gardfile row matches the serial, the certificate number
        ' and the open date, and NULL otherwise. The certificate number is the trimmed prefix
        ' joined to the trimmed suffix. For example, prefix 'AB ' and suffix 12345 give 'AB12345',
        ' which must equal CC_D.
        ExecQry("UPDATE post.dbo.DP SET Pledge_D=(SELECT 1 FROM DCL.KVP_GARDFILE WHERE REMARKS='PLEDGED'   and transdate <='11/30/2011'  AND SLNO collate database_default =post.dbo.dp.acctno  collate database_default AND RTRIM(PREFIX collate database_default)+RTRIM(CAST(SUFFIX AS VARCHAR ))= post.dbo.DP.CC_D  AND transdate=post.dbo.dp.OPENDT_D) WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "Pledge", 5000)
        ' The balance is the denomination of the gardfile rows matched on serial, certificate
        ' number and open date; TOP 1 takes one when a certificate has both a purchase and a
        ' pledge row.
        ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT TOP 1 DENOM FROM DCL.KVP_GARDFILE WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default  and transdate <='11/30/2011'  AND RTRIM(PREFIX collate database_default)+RTRIM(CAST(SUFFIX AS VARCHAR )collate database_default)= post.dbo.DP.CC_D collate database_default AND transdate=post.dbo.DP.OPENDT_D) WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "Balance", 0)
        ' TOP 1 1 returns a single 1 even when several binder rows for the serial are marked
        ' minor. With no such row the value is NULL.
        ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT TOP 1 1 FROM DCL.kvp_binder WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default AND minor='Y') WHERE man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "Minors", 5000)
        StopTrace()

        '********************************************************kvp
        ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT NAME1 FROM dcl.KVP_BINDER WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default  and transdate >='11/18/2014') WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "Name", 5000)
        ' Open date for KVN uses the same remark-prefix list, limited to rows on or after the
        ' later cut-off. It has to precede the DLT, pledge and balance steps below.
        ExecQry("UPDATE post.dbo.DP SET OpenDt_D=(SELECT top 1 transdate FROM dcl.kvp_gardfile WHERE  transdate >='11/18/2014' and SLNO collate database_default =post.dbo.dp.acctno  collate database_default and (remarks like'PURCHASED%' or remarks like 'UNPLEDGED%' or remarks like 'Original%' or remarks like 'PLEDGED%' or remarks like 'DUPLICATE%')) WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "OpenDate", 5000)
        ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(Addr1))  FROM dcl.kvp_addrbook WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "Address", 5000)
        ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM dcl.kvp_addrbook  WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "Pin", 5000)
        ' Nominees for KVN rows are looked up under SCHEME='KVN' in NOMINEEINFO.
        ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default AND SCHEME='KVN' AND STATUS='R') WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "Nomn.Regn.", 5000)
        ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default AND SCHEME='KVN' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "Nomn.Count", 5000)
        ExecQry("UPDATE post.dbo.DP SET ACTYPE_D=(SELECT top 1 ACTYPE FROM dcl.KVP_BINDER WHERE   transdate >='11/18/2014' and  SLNO collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "Account Type", 5000)
        ExecQry("UPDATE post.dbo.DP SET MODE_D=actype_d WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "Mode of Operation", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'M' and SCHEME_D='KVN' AND MODE_D='S'", "M_GenList(KVP)", "Account Holders(1)", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'M' and SCHEME_D='KVN' AND MODE_D<>'S'", "M_GenList(KVP)", "Account Holders(2)", 0)
        ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "DLT", 0)
        ' Pledge and balance for KVN match on serial, certificate number and OPENDT_D, exactly as
        ' in the KVP block.
        ExecQry("UPDATE post.dbo.DP SET Pledge_D=(SELECT 1 FROM DCL.KVP_GARDFILE WHERE REMARKS='PLEDGED'   and transdate >='11/18/2014'  AND SLNO collate database_default =post.dbo.dp.acctno  collate database_default AND RTRIM(PREFIX collate database_default)+RTRIM(CAST(SUFFIX AS VARCHAR ))= post.dbo.DP.CC_D  AND transdate=post.dbo.dp.OPENDT_D) WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "Pledge", 5000)
        ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT TOP 1 DENOM FROM DCL.KVP_GARDFILE WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default  and transdate >='11/18/2014'  AND RTRIM(PREFIX collate database_default)+RTRIM(CAST(SUFFIX AS VARCHAR )collate database_default)= post.dbo.DP.CC_D collate database_default AND transdate=post.dbo.DP.OPENDT_D) WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "Balance", 0)
        ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT TOP 1 1 FROM DCL.kvp_binder WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default AND minor='Y') WHERE man_ed = 'M' and SCHEME_D='KVN'", "M_GenList(KVP)", "Minors", 5000)
        StopTrace()

        '*****************************************NSC
        ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT NAME1 FROM dcl.NSC_BINDER WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "Name", 5000)
        ' The NS8 block reads the NSC tables with no transdate cut-off. Its pledge and balance
        ' steps match on serial and certificate number only, without the open-date condition the
        ' KVP blocks use.
        ExecQry("UPDATE post.dbo.DP SET OpenDt_D=(SELECT top 1 transdate FROM dcl.NSC_gardfile WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default and (remarks like'PURCHASED%' or remarks like 'UNPLEDGED%' or remarks like 'Original%' or remarks like 'PLEDGED%' or remarks like 'DUPLICATE%')) WHERE man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "OpenDate", 5000)
        ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(Addr1))  FROM dcl.NSC_addrbook WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "Address", 5000)
        ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM dcl.NSC_addrbook  WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "Pin", 5000)
        ' DP rows with SCHEME_D 'NS8' are matched to NOMINEEINFO rows under SCHEME='NSC'.
        ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default AND SCHEME='NSC' AND STATUS='R') WHERE man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "Nomn.Regn.", 5000)
        ' ACCTNO is converted to varchar(10) before the collated comparison, so only the first ten
        ' characters of its text form take part.
        ExecQry("uPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE convert(varchar(10),ACCTNO) collate database_default = post.dbo.dp.acctno collate database_default AND SCHEME='NSC' AND STATUS='R' GROUP BY ACCTNO) WHERE  man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "Nomn.Count", 5000)
        ' The certificate type comes from NSCTYPE, and the next step copies it into MODE_D
        ' unchanged.
        ExecQry("UPDATE post.dbo.DP SET ACTYPE_D=(SELECT top 1 NSCTYPE FROM dcl.NSC_BINDER WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "Account Type", 5000)
        ExecQry("UPDATE post.dbo.DP SET MODE_D=actype_d WHERE man_ed = 'M' and SCHEME_D='NS8' ", "M_GenList(NSC)", "Mode of Operation", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'M' and SCHEME_D='NS8' AND MODE_D='S'", "M_GenList(NSC)", "Account Holders(1)", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'M' and SCHEME_D='NS8' AND MODE_D<>'S'", "M_GenList(NSC)", "Account Holders(2)", 0)
        ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "DLT", 0)
        ' Pledge_D is 1 when any 'PLEDGED' gardfile row matches the serial and the joined
        ' prefix-suffix certificate number. The date is not checked.
        ExecQry("UPDATE post.dbo.DP SET Pledge_D=(SELECT 1 FROM DCL.NSC_GARDFILE WHERE REMARKS='PLEDGED' AND SLNO collate database_default =post.dbo.dp.acctno  collate database_default AND RTRIM(PREFIX collate database_default)+RTRIM(CAST(SUFFIX AS VARCHAR )collate database_default)= post.dbo.DP.CC_D collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "Pledge", 5000)
        ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT TOP 1 DENOM FROM DCL.NSC_GARDFILE WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default AND RTRIM(PREFIX collate database_default)+RTRIM(CAST(SUFFIX AS VARCHAR )collate database_default)= post.dbo.DP.CC_D collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "Balance", 5000)
        ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT TOP 1 1 FROM DCL.NSC_binder WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default AND minor='Y') WHERE man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "Minors", 5000)
        StopTrace()
        '*****************************************N92
        ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT rtrim(ltrim(name)) FROM DCL.nss_customer WHERE ACCTNO=post.dbo.dp.acctno and custid=1) WHERE man_ed = 'M' and SCHEME_D='N92'", "M_GenList(N92)", "Name", 5000)
        ' Name, address and pin for N92 all come from the nss_customer row with custid 1 only.
        ' Accounts without such a row get NULL.
        ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(ADDR)) FROM DCL.nss_customer WHERE ACCTNO=post.dbo.dp.acctno and custid=1) WHERE man_ed = 'M' and SCHEME_D='N92'", "M_GenList(N92)", "Address", 5000)
        ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM DCL.NSS_CUSTOMER WHERE ACCTNO=post.dbo.dp.acctno and custid=1) WHERE man_ed = 'M' and SCHEME_D='N92'", "M_GenList(N92)", "Pin", 5000)
        ' The latest ledger transdate becomes DLT_D. This block has no open-date fallback, so an
        ' account with no ledger rows keeps NULL.
        ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(TRANSDATE) FROM DCL.NSS_ledger WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='N92'", "M_GenList(N92)", "DLT", 5000)
        ' NSS nominee rows have no status filter, so every row for the account counts. The count
        ' is NULL rather than 0 when there are none.
        ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMNO) FROM DCL.NSS_NOMINEEINFO WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='N92'", "M_GenList(N92)", "Nomn.Regn.", 5000)
        ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMNO) FROM DCL.NSS_NOMINEEINFO WHERE ACCTNO=post.dbo.dp.acctno GROUP BY ACCTNO) WHERE man_ed = 'M' and SCHEME_D='N92'", "M_GenList(N92)", "Nomn.Count", 5000)
        ' Mode folding from NSS_INDEXREG: 'JA' and 'JB' are kept, and anything else becomes 'S'.
        ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' ELSE 'S'  END FROM DCL.NSS_INDEXREG WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='N92'", "M_GenList(N92)", "Mode of Operation", 5000)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'M' and SCHEME_D='N92' AND MODE_D='S'", "M_GenList(N92)", "Account Holders(1)", 0)
        ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'M' and SCHEME_D='N92' AND MODE_D<>'S'", "M_GenList(N92)", "Account Holders(2)", 0)
        ' Overrides the value 2 set just before, so it must follow it. Joint accounts whose
        ' comnindx row under SCHEME 'NSS' has a trimmed name3 longer than one character get 3
        ' holders.
        ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE man_ed = 'M' and SCHEME_D='N92' AND MODE_D<>'S' AND ACCTNO  IN (select distinct acctno  from dcl.comnindx where SCHEME='NSS' and len(rtrim(name3))>1)", "M_GenList(N92)", "Account Holders(3)", 5000)
        ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM DCL.NSS_LEDGER WHERE ACCTNO=post.dbo.dp.acctno AND transdate >='03/31/2010') WHERE man_ed = 'M' and SCHEME_D='N92'", "M_GenList(N92)", "History", 5000)
        ' Same last-posting rule as SB: the highest SEQNO on the latest TRANSDATE supplies the
        ' balance.
        ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT BALANCE FROM DCL.NSS_LEDGER WHERE ACCTNO=post.dbo.dp.acctno AND SEQNO IN (SELECT MAX(SEQNO) FROM DCL.NSS_LEDGER WHERE ACCTNO=post.dbo.dp.acctno AND TRANSDATE IN (SELECT MAX(TRANSDATE) FROM DCL.NSS_LEDGER WHERE ACCTNO=post.dbo.dp.acctno))) WHERE man_ed = 'M' and SCHEME_D='N92'", "M_GenList(N92)", "Balance", 10000)
        ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT 1 FROM DCL.nss_customer WHERE Acctno=post.dbo.dp.acctno AND minor='Y') WHERE man_ed = 'M' and SCHEME_D='N92'", "M_GenList(N92)", "Minors", 5000)
        StopTrace()
        '89 CDS******************************************************************************************************************************************
        If tdisc = 1 Then

            ' This block runs only when tdisc is 1. DS rows in DP carry old account numbers, while
            ' the sbdisc tables are keyed by new ones. Each subquery therefore joins through the
            ' mapping table (scheme 'DS') and renames oldacctno to acctno, so the outer comparison
            ' sees old numbers. Only the custid '1' customer row supplies the address and pin.
            ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(ADDR)) FROM (select  oldacctno as acctno, addr from (select acctno,addr from dcl.manual_sbdisc_customer where  custid = '1') a,(select oldacctno    ,newacctno  from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b where a.acctno = b.newacctno)  a  WHERE ACCTNO collate database_default = post.dbo.dp.acctno collate database_default ) WHERE man_ed = 'M' and SCHEME_D='DS'", "M_GenList(CDS)", "Address", 5000)
            ExecQry("UPDATE post.dbo.DP SET pin_D=(SELECT rtrim(ltrim(pincode)) FROM (select  oldacctno as acctno, pincode from (select acctno,pincode from dcl.manual_sbdisc_customer where  custid = '1') a,(select oldacctno    ,newacctno  from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b where a.acctno = b.newacctno)  a  WHERE ACCTNO collate database_default = post.dbo.dp.acctno collate database_default ) WHERE man_ed = 'M' and SCHEME_D='DS'", "M_GenList(CDS)", "Pincode", 5000)
            ' Holder count is the highest custid among the mapped customer rows. For example,
            ' custids '1', '2' and '3' give 3. Converting to int makes '10' rank above '9'. These
            ' tables are named through mde.dcl, unlike the rest of the block.
            ExecQry("UPDATE post.dbo.DP SET hold_d =(SELECT max(custid) FROM (select  oldacctno as acctno, custid  from (select acctno,convert(int,custid) as custid from mde.dcl.manual_sbdisc_customer) a ,(select oldacctno    ,newacctno  from mde.dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b where a.acctno = b.newacctno)  a  WHERE  ACCTNO collate database_default = post.dbo.dp.acctno collate database_default ) WHERE man_ed = 'M' and SCHEME_D='DS'", "M_GenList(CDS)", "Holder", 5000)

            ' Counts the sbdisc ledger rows of the new account, reached through the mapping. The
            ' result is 0 when none exist.
            ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) as acctno FROM  (select  oldacctno as acctno from (select acctno from  dcl.manual_sbdisc_ledger) a , (select oldacctno    ,newacctno  from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b  where a.acctno = b.newacctno)  a  WHERE  ACCTNO collate database_default=post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='DS'", "M_GenList(CDS)", "History", 5000)
            ' The nominee number comes from the mapping table's oldnomno, not from nomineeinfo.
            ' Nomineeinfo only proves that a nominee row exists for the new account. The scalar
            ' DISTINCT needs exactly one distinct old nominee number per account.
            ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMNO) FROM (select  oldacctno as acctno,oldnomno as nomno from (select acctno from  dcl.manual_sbdisc_nomineeinfo) a , (select oldacctno ,newacctno, oldnomno from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b  where a.acctno = b.newacctno)  a WHERE ACCTNO collate database_default = post.dbo.dp.acctno collate database_default) WHERE man_ed = 'M' and SCHEME_D='DS'", "M_GenList(CDS)", "Nom_no", 5000)
            ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMNO) FROM (select  oldacctno as acctno,oldnomno as nomno from (select acctno from  dcl.manual_sbdisc_nomineeinfo) a , (select oldacctno ,newacctno, oldnomno from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b  where a.acctno = b.newacctno)  a WHERE ACCTNO collate database_default = post.dbo.dp.acctno collate database_default) WHERE man_ed = 'M' and SCHEME_D='DS'", "M_GenList(CDS)", "Nom_Count", 5000)

            ' Minor_D is 1 when guardian info exists for the mapped account and NULL otherwise. As
            ' a scalar subquery it must find at most one guardian row.
            ExecQry("UPDATE post.dbo.DP SET Minor_D =(SELECT 1 FROM (select  oldacctno as acctno from (select acctno from  dcl.manual_sbdisc_gaurdianinfo ) a , (select oldacctno ,newacctno from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b  where a.acctno = b.newacctno)  a WHERE  ACCTNO collate database_default = post.dbo.dp.acctno collate database_default) WHERE man_ed = 'M' and SCHEME_D='DS'", "M_GenList(CDS)", "Minor", 5000)

            ' N87 repeats the N92 steps against the manual_nss87 tables, still only when tdisc is
            ' 1. Name, address and pin come only from the custid 1 customer row.
            ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT rtrim(ltrim(name)) FROM DCL.manual_nss87_customer WHERE ACCTNO=post.dbo.dp.acctno and custid=1) WHERE man_ed = 'M' and SCHEME_D='N87'", "M_GenList(N87)", "Name", 5000)
            ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(ADDR)) FROM DCL.manual_nss87_customer WHERE ACCTNO=post.dbo.dp.acctno and custid=1) WHERE man_ed = 'M' and SCHEME_D='N87'", "M_GenList(N87)", "Address", 5000)
            ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM DCL.manual_nss87_CUSTOMER WHERE ACCTNO=post.dbo.dp.acctno and custid=1) WHERE man_ed = 'M' and SCHEME_D='N87'", "M_GenList(N87)", "Pin", 5000)
            ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(TRANSDATE) FROM DCL.manual_nss87_ledger WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='N87'", "M_GenList(N87)", "DLT", 5000)
            ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMNO) FROM DCL.manual_nss87_NOMINEEINFO WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='N87'", "M_GenList(N87)", "Nomn.Regn.", 5000)
            ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMNO) FROM DCL.manual_nss87_NOMINEEINFO WHERE ACCTNO=post.dbo.dp.acctno GROUP BY ACCTNO) WHERE man_ed = 'M' and SCHEME_D='N87'", "M_GenList(N87)", "Nomn.Count", 5000)
            ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' ELSE 'S'  END FROM DCL.manual_nss87_INDEXREG WHERE ACCTNO=post.dbo.dp.acctno) WHERE man_ed = 'M' and SCHEME_D='N87'", "M_GenList(N87)", "Mode of Operation", 5000)
            ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'M' and SCHEME_D='N87' AND MODE_D='S'", "M_GenList(N87)", "Account Holders(1)", 0)
            ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'M' and SCHEME_D='N87' AND MODE_D<>'S'", "M_GenList(N87)", "Account Holders(2)", 0)
            ' As in N92, this must follow the Hold_D=2 step. Here comnindx is filtered on SCHEME
            ' 'N87' instead of 'NSS'.
            ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE man_ed = 'M' and SCHEME_D='N87' AND MODE_D<>'S' AND ACCTNO    IN (select distinct ACCTNO  from dcl.comnindx where SCHEME='N87' and len(rtrim(name3))>1)", "M_GenList(N87)", "Account Holders(3)", 5000)
            ' A ledger row is counted only when it is neither a 'DP' transaction nor seqno 1 and
            ' is dated after the cut-off. For example, a 'WD' row with seqno 1 is excluded.
            ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT (COUNT(ACCTNO)) FROM DCL.manual_nss87_LEDGER WHERE (transtype <> 'DP' and seqno <>  1) and ACCTNO=post.dbo.dp.acctno AND transdate >'03/31/2010') WHERE man_ed = 'M' and SCHEME_D='N87'", "M_GenList(N87)", "History", 5000)
            ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT BALANCE FROM DCL.manual_nss87_LEDGER WHERE ACCTNO=post.dbo.dp.acctno AND SEQNO IN (SELECT MAX(SEQNO) FROM DCL.manual_nss87_LEDGER WHERE ACCTNO=post.dbo.dp.acctno AND TRANSDATE IN (SELECT MAX(TRANSDATE) FROM DCL.manual_nss87_LEDGER WHERE ACCTNO=post.dbo.dp.acctno))) WHERE man_ed = 'M' and SCHEME_D='N87'", "M_GenList(N87)", "Balance", 10000)
            ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT 1 FROM DCL.manual_nss87_customer WHERE Acctno=post.dbo.dp.acctno AND minor='Y') WHERE man_ed = 'M' and SCHEME_D='N87'", "M_GenList(N87)", "Minors", 5000)

            StopTrace()
        End If

        ' The NS9 block below runs only when tnscix is 1. It repeats the NS8 steps against the
        ' nscix tables.
        If tnscix = 1 Then

            ' Brings nscix gardfile dates into line with the binder, the same way as the KVP and
            ' NSC sync above. It runs before the NS9 open-date lookup reads them.
            ExecQry("update  dcl.nscix_gardfile set transdate = b.bitransdate from dcl.nscix_gardfile a inner join (select prefix,suffix,bitransdate  from (select  slno as bislno,transdate as bitransdate from dcl.nscix_binder  )  a inner join (select prefix,suffix,slno as gaslno,transdate  as gatransdate from dcl.nscix_gardfile ) b  on a.bislno  = b.gaslno where bitransdate <> gatransdate ) b on a.prefix = b.prefix and a.suffix = b.suffix", "NSCIX Update", "Updates", 0)


            ' Name_D comes from nscix_BINDER by serial, with no date cut-off.
            ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT NAME1 FROM dcl.nscix_BINDER WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(nscix)", "Name", 5000)
            ' Same remark-prefix rule for the open date. It must precede the DLT step, which
            ' copies this value.
            ExecQry("UPDATE post.dbo.DP SET OpenDt_D=(SELECT top 1 transdate FROM dcl.nscix_gardfile WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default and (remarks like'PURCHASED%' or remarks like 'UNPLEDGED%' or remarks like 'Original%' or remarks like 'PLEDGED%' or remarks like 'DUPLICATE%')) WHERE man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(nscix)", "OpenDate", 5000)
            ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(Addr1))  FROM dcl.nscix_addrbook WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(nscix)", "Address", 5000)
            ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM dcl.nscix_addrbook  WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(NS9)", "Pin", 5000)
            ' Nominee rows for NS9 are looked up under SCHEME='NS9'.
            ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default AND SCHEME='NS9' AND STATUS='R') WHERE man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(nscix)", "Nomn.Regn.", 5000)
            ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE acctno collate database_default =post.dbo.dp.acctno  collate database_default AND SCHEME='NS9' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(nscix)", "Nomn.Count", 5000)
            ExecQry("UPDATE post.dbo.DP SET ACTYPE_D=(SELECT top 1 NSCTYPE FROM dcl.nscix_BINDER WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(nscix)", "Account Type", 5000)
            ExecQry("UPDATE post.dbo.DP SET MODE_D=actype_d WHERE man_ed = 'M' and SCHEME_D='NS9' ", "M_GenList(nscix)", "Mode of Operation", 0)
            ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'M' and SCHEME_D='NS9' AND MODE_D='S'", "M_GenList(NSC)", "Account Holders(1)", 0)
            ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'M' and SCHEME_D='NS9' AND MODE_D<>'S'", "M_GenList(NSC)", "Account Holders(2)", 0)
            ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(nscix)", "DLT", 0)
            ' As in NS8, pledge and balance match on the serial and the joined certificate number,
            ' with no date check.
            ExecQry("UPDATE post.dbo.DP SET Pledge_D=(SELECT 1 FROM DCL.nscix_GARDFILE WHERE REMARKS='PLEDGED' AND SLNO collate database_default =post.dbo.dp.acctno  collate database_default AND RTRIM(PREFIX collate database_default)+RTRIM(CAST(SUFFIX AS VARCHAR )collate database_default)= post.dbo.DP.CC_D collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(nscix)", "Pledge", 5000)
            ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT TOP 1 DENOM FROM DCL.nscix_GARDFILE WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default AND RTRIM(PREFIX collate database_default)+RTRIM(CAST(SUFFIX AS VARCHAR )collate database_default)= post.dbo.DP.CC_D collate database_default) WHERE man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(nscix)", "Balance", 5000)
            ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT TOP 1 1 FROM DCL.nscix_binder WHERE SLNO collate database_default =post.dbo.dp.acctno  collate database_default AND minor='Y') WHERE man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(nscix)", "Minors", 5000)
            ' The scanned-record table files these accounts under scheme 'NC9'. The result is 0 or
            ' 1, because distinct account numbers are counted after filtering to this one account.
            ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'NC9' AND acctno collate database_default =post.dbo.dp.acctno  collate database_default) where man_ed = 'M' and SCHEME_D='NS9'", "M_GenList(NSC IX)", "Sign.count", 5000)


        End If
        StopTrace()




        ''*****************************************
        'RUNNING AT POST IN PART 4
        '*****************************************
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'RD' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='RD'", "M_GenList(RD)", "Sign.count", 5000)
        ' These signature steps run whatever the values of tdisc and tnscix. COUNT(DISTINCT
        ' acctno) filtered to one account acts as a presence flag: three scanned rows still give
        ' 1, and none give 0. The scan-table scheme code does not always equal SCHEME_D. Here 'SB'
        ' covers both SB and SDS rows.
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'SB' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D in ('SB','SDS')", "M_GenList(SB)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'SCS' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='SCS'", "M_GenList(SCS)", "Sign.count", 5000)
        ' TD rows receive only this signature flag from the method.
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'TD' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='TD'", "M_GenList(TD)", "Sign.count", 5000)
        ' N92 rows are matched under the scan-table scheme 'NSS'.
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'NSS' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='N92'", "M_GenList(N92)", "Sign.count", 5000)
        ' NS8 rows are matched under the scan-table scheme 'NSC'.
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'NSC' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='NS8'", "M_GenList(NSC)", "Sign.count", 5000)
        ' PPF rows receive only this signature flag from the method.
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'PPF' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='PPF'", "M_GenList(PPF)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'MIS' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='MIS'", "M_GenList(MIS)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'KVP' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='KVP'", "M_GenList(KVP)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'N87' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='N87'", "M_GenList(N87)", "Sign.count", 5000)
        ' From here to the end of the list, except for DS, each scheme code receives only this
        ' flag from the method. The scan-table code equals SCHEME_D.
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'C1' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='C1'", "M_GenList(C1)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'C2' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='C2'", "M_GenList(C2)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'C3' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='C3'", "M_GenList(C3)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'C4' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='C4'", "M_GenList(C4)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'C5' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='C5'", "M_GenList(C5)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'C6' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='C6'", "M_GenList(C6)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'C7' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='C7'", "M_GenList(C7)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'C8' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='C8'", "M_GenList(C8)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'CC' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='CC'", "M_GenList(CC)", "Sign.count", 5000)
        ' DD, DE and DS reuse the 'M_GenList(CC)' label, so those labels do not tell these steps
        ' apart.
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'DD' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='DD'", "M_GenList(CC)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'DE' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='DE'", "M_GenList(CC)", "Sign.count", 5000)
        ' DS rows match the scan table by their own account numbers, with no old-to-new mapping,
        ' and they get this flag even when the tdisc block did not run.
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'DS' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='DS'", "M_GenList(CC)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'IP' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='IP'", "M_GenList(IP)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'MS' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='MS'", "M_GenList(MS)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'N1' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='N1'", "M_GenList(N1)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'N2' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='N2'", "M_GenList(N2)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'N3' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='N3'", "M_GenList(N3)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'ND' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='ND'", "M_GenList(ND)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'NS' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='NS'", "M_GenList(NS)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'S1' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='S1'", "M_GenList(S1)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'S2' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='S2'", "M_GenList(S2)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'SC' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='SC'", "M_GenList(SC)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'T1' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='T1'", "M_GenList(T1)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'T2' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='T2'", "M_GenList(T2)", "Sign.count", 5000)
        ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM mde_sign.dcl.scan_record_table  where  scheme = 'T3' AND acctno collate database_default =post.dbo.dp.acctno collate database_default ) where man_ed = 'M' and SCHEME_D='T3'", "M_GenList(T3)", "Sign.count", 5000)
        StopTrace()

        ' This statement has no man_ed filter, so every DP row with a NULL man_type becomes an
        ' empty string.
        ExecQry("UPDATE post.dbo.DP SET man_type ='' where man_type is null", "M_GenList(All)", "Man_type.", 0)
        ' Must run after every Minor_D step above. For minor rows it clears the nominee number and
        ' then the count, across all DP rows rather than only man_ed 'M' ones.
        ExecQry("UPDATE post.dbo.DP SET NomNo_D=null where minor_d=1 and NomNo_D is not null", "M_GenList(All)", "Minor Nomn.", 0)
        ExecQry("UPDATE post.dbo.DP SET NomCnt_D=null where minor_d=1 and Nomcnt_D is not null", "M_GenList(N92)", "Minor Nomn.Count", 0)
        ' Closes the wait screen opened at the start of the method, after the last statement has
        ' been issued.
        pgWheel.CloseWaitScreen()
    End Sub


End Class
