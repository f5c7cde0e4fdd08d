' Fills the derived columns of post.dbo.DP for rows with man_ed = 'E', one scheme at a time, by
' running a fixed sequence of UPDATE statements through Churn.ExecQry. Each scheme block reads
' that scheme's index, ledger, nominee, agent and branch tables and writes the *_D columns. Later
' statements in a block read columns that earlier ones wrote: MODE_D before Hold_D, DLT_D before
' its open-date fallback, and OpenDt_D before the pledge and balance matches. Three blocks run
' only when the form fields tdisc, tnscix or tssa equal 1. A signature-count pass over the scheme
' codes and a table-wide cleanup of minors' nominee fields close the run, so they see the values
' every block wrote.
Partial Public Class ReconciliationForm
    Inherits Form

    ''' <summary>
    ''' Call this only after poCode, monthEnd, nxtWDay, nxDay, tdsYear, tdisc, tnscix and tssa hold
    ''' this run's values. Their text is concatenated into the SQL as is: poCode must be a valid
    ''' literal for POCODE, monthEnd and nxtWDay valid SQL date expressions with any quotes they
    ''' need, and nxDay a day-of-month number. tdsYear must be a whole boolean condition, because it
    ''' follows a bare AND. The statements run in order, and later ones rely on values the earlier
    ''' ones wrote.
    ''' </summary>
    Private Sub GenLiveListVals()
        ' The wait screen stays up for the whole run and is closed only by the last statement,
        ' after the cleanup updates.
        pgWheel.ShowWaitScreen("Generating List of Live Accounts for Sanchaypost")
        ' StopTrace is called before each scheme block and again before the cleanup; none of the
        ' SQL here depends on it.
        Churn.StopTrace()

        ' Every SET col=(subquery) form below rewrites the column on all selected rows, and an
        ' account with no matching source row gets NULL, so values from an earlier run do not
        ' survive in these columns. The subquery must return at most one row. DISTINCT collapses
        ' repeated rows of the same nominee number, but two different registered numbers for one
        ' account make SQL Server reject the whole statement. SDS rows read the SB nominee data.
        Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='SB' AND STATUS='R') WHERE  man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "Nomn.Regn.", 10000)
        ' COUNT with GROUP BY ACCTNO returns no row at all, not 0, when an account has no
        ' registered nominee, so NomCnt_D is NULL rather than zero for such accounts. Example:
        ' three NOMINEEINFO rows with STATUS 'R' give 3.
        Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='SB' AND STATUS='R' GROUP BY ACCTNO) WHERE  man_ed = 'E' and  SCHEME_D in ('SB','SDS')", "GenList(SB)", "Nomn.Count", 10000)
        ' Only the ACSTATUS values S and F are carried over; any other status becomes an empty
        ' string, and an account absent from INDEXREG gets NULL.
        Churn.ExecQry("UPDATE post.dbo.DP SET Status_D=(SELECT CASE ACSTATUS WHEN 'S' THEN 'S' WHEN 'F' THEN 'F' ELSE '' END FROM DCL.INDEXREG WHERE ACCTNO=DP.ACCTNO) WHERE  man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "Status", 5000)
        ' Maps ACTYPE into three modes: JA stays JA; JB, NJ and BJ all become JB; everything else
        ' becomes S. The holder steps below test whether MODE_D equals S, so this must run before
        ' them.
        Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' WHEN 'NJ' THEN 'JB' WHEN 'BJ' THEN 'JB' ELSE 'S'  END FROM DCL.INDEXREG WHERE ACCTNO=DP.ACCTNO) WHERE  man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "Account Type")
        ' Must follow the CASE mapping above. PN accounts were mapped to S there, and this step
        ' reclassifies them as JB when INDEXREG also holds a second name longer than three
        ' characters after trimming, so the holder steps count them as joint.
        Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D='JB' WHERE  man_ed = 'E' and SCHEME_D in ('SB','SDS') AND ACTYPE_D='PN' and Acctno in (select Acctno from dcl.indexreg where actype='PN' and name2 is not null and LEN(rtrim(name2))>3)", "GenList(SB)", "Mode of Operation")
        ' Hold_D is built in three passes that overwrite each other: mode S gives 1, any other
        ' mode gives 2, and a non-S account with a third name in comnindx is raised to 3. A row
        ' whose MODE_D is NULL matches neither = 'S' nor <> 'S' and keeps its previous Hold_D.
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE  man_ed = 'E' and SCHEME_D in ('SB','SDS') AND MODE_D='S'", "GenList(SB)", "Account Holders(1)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE  man_ed = 'E' and SCHEME_D in ('SB','SDS') AND MODE_D<>'S'", "GenList(SB)", "Account Holders(2)")
        ' The third-holder test needs name3 to be longer than one character after right-trimming.
        ' Example: a JB account whose name3 is 'AB' ends with Hold_D 3; with name3 'A' it stays at
        ' 2.
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE  man_ed = 'E' and SCHEME_D in ('SB','SDS') AND MODE_D<>'S' AND ACCTNO IN (select distinct acctno from dcl.comnindx where SCHEME='SB' and len(rtrim(name3))>1 and acctno in(select acctno from DP WHERE SCHEME_D in ('SB','SDS')))", "GenList(SB)", "Account Holders(3)")
        ' ChqBk_D is 1 for cheque accounts and NULL otherwise, never 0. The two cheque counts that
        ' follow only touch rows where it equals 1, so this step must run first.
        Churn.ExecQry("UPDATE post.dbo.DP SET ChqBk_D=(select 1 from dcl.indexreg WHERE Acctno=DP.ACCTNO and chqacct='Y') WHERE  man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "Cheque Accounts")
        ' Counts distinct cheque numbers in status N that were not later marked S: a cheque drops
        ' out when an S entry with a later issuedate exists for it. Example: cheques 101, 102 and
        ' 103 issued as N, with 102 later marked S, give UnChq_D 2.
        Churn.ExecQry("UPDATE post.dbo.DP SET UnChq_D=(select count(DISTINCT chqno) from dcl.chqreg c where chqstatus in ('N') and acctno=DP.ACCTNO and chqno not in (select distinct chqno from dcl.chqreg where chqstatus='S' and issuedate>c.issuedate and acctno=DP.ACCTNO)) WHERE  man_ed = 'E' and SCHEME_D in ('SB','SDS') AND CHQBK_D=1", "GenList(SB)", "Unused Cheques")
        ' Mirror of the previous count: distinct cheques in status S that have no later N entry.
        ' In the example above StChq_D is 1, for cheque 102; if 102 were later issued again as N,
        ' it would count as unused instead.
        Churn.ExecQry("UPDATE post.dbo.DP SET StChq_D=(select count(DISTINCT chqno) from dcl.chqreg c where chqstatus in ('S') and acctno=DP.ACCTNO and chqno not in (select distinct chqno from dcl.chqreg where chqstatus='N' and issuedate>c.issuedate and acctno=DP.ACCTNO)) WHERE  man_ed = 'E' and SCHEME_D in ('SB','SDS') AND CHQBK_D=1", "GenList(SB)", "Stopped Cheques")
        ' Counts SB ledger rows posted after a fixed cutoff date. Accounts without such rows get
        ' 0, not NULL, because a COUNT with no GROUP BY always returns a value.
        Churn.ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM DCL.LEDGER WHERE ACCTNO=DP.ACCTNO AND LOTDATE>'03/31/2011') WHERE  man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "History", 5000)
        ' Unlike the scalar-subquery updates, this UPDATE…FROM join changes only matched rows, so
        ' an account missing from bo_details keeps its previous BO_D. The collate clauses make
        ' both sides compare under the database default collation. Because the join requires
        ' Scheme_D to equal the branch row's scheme and only SB branch rows are selected, SDS rows
        ' are not changed here.
        Churn.ExecQry("UPDATE post.dbo.DP SET  BO_D = b.branch_name from DP a inner join (select SCHEME, acctno,branch_name  from dcl.bo_details where scheme = 'SB') B ON A.Acctno = B.acctno AND A.Scheme_D collate database_default= B.SCHEME collate database_default and man_ed = 'E'", "GenList(SB)", "BO Details", 5000)
        ' Covers the SDS rows skipped above by taking the SB branch row for the same account
        ' number, with no scheme match.
        Churn.ExecQry("UPDATE post.dbo.DP SET  BO_D = b.branch_name from DP a inner join (select SCHEME, acctno,branch_name  from dcl.bo_details where scheme ='SB') B ON A.Acctno = B.acctno AND A.Scheme_D = 'SDS'  and man_ed = 'E'", "GenList(SB)", "BO Details_SDS", 5000)
        ' Picks the earliest-dated agent among opening records whose code appears in nsc_agents;
        ' the RD, MIS and PPF blocks sort descending and so take the latest. With no qualifying
        ' agent, AgentID_D is NULL.
        Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT top 1 AGENTCODE from dcl.accountopen_through_agent where SCHEME='SB' AND acctno=dp.acctno and agentcode in (select distinct authority_no from dcl.nsc_agents) order by transdate) where man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "Agents", 5000)
        ' DLT_D takes the newest ibbdate in the ledger. The next step fills accounts that have no
        ' ledger rows from OPENDT_D, so the two must run in this order.
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(ibbdate) FROM DCL.LEDGER where acctno=dp.acctno ) where man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "DLT", 10000)
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'E' and SCHEME_D in ('SB','SDS') AND DLT_D IS NULL", "GenList(SB)", "DLT / OpenDate")
        ' Reads the closing balance: first the latest LOTDATE for the account, then the highest
        ' SEQNO on that date, then that row's BALANCE. Example: with rows (d1, seq 7, 900), (d2,
        ' seq 3, 1200) and (d2, seq 4, 1150), where d2 is later, Balance_D is 1150.
        Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT BALANCE FROM DCL.LEDGER WHERE ACCTNO=DP.ACCTNO AND SEQNO IN (SELECT MAX(SEQNO) FROM DCL.LEDGER WHERE ACCTNO=DP.ACCTNO AND LOTDATE IN (SELECT MAX(LOTDATE) FROM DCL.LEDGER WHERE ACCTNO=DP.ACCTNO))) WHERE man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "Balance", 10000)
        ' The inner GROUP BY acctno, pan_no removes repeated rows of the same PAN, so an account
        ' with one non-empty PAN yields one value. Two different PANs for one account would return
        ' two rows and fail the statement.
        Churn.ExecQry("UPDATE post.dbo.DP SET PAN_D=(select pan_no as pan_no from (select pan_no,acctno from dcl.Agt_Act where pan_no <> '' group by acctno,pan_no ) a WHERE ACCTNO=dp.Acctno   and pan_no <> '') WHERE man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "PAN_NO", 5000)
        ' Must run before the next step. Accounts that already have a PAN get ' / ' and their
        ' UIDAI number appended, giving 'PAN / UID', while the next step handles only accounts
        ' whose PAN_D is still NULL.
        Churn.ExecQry("UPDATE post.dbo.DP SET PAN_D= pan_d collate database_default + ' / ' + (SELECT UIDNO FROM DCL.UIDAI WHERE ACCTNO  = DP.ACCTNO   AND SCHEME='SB'  AND POCODE=" & poCode & "  )  collate database_default WHERE man_ed = 'E' and SCHEME_D in ('SB','SDS') and PAN_D is not null ", "GenList(SB)", "UIDAI1", 5000)
        ' Accounts with no PAN get the UIDAI number alone. If this ran before the append step, the
        ' append would also act on the values written here.
        Churn.ExecQry("UPDATE post.dbo.DP SET PAN_D= (SELECT UIDNO FROM DCL.UIDAI WHERE ACCTNO=DP.ACCTNO AND SCHEME='SB' AND POCODE=" & poCode & "    ) WHERE man_ed = 'E' and SCHEME_D in ('SB','SDS') and PAN_D is  null ", "GenList(SB)", "UIDAI2", 5000)
        ' Job card numbers are looked up by account number; an account without one gets NULL.
        Churn.ExecQry("UPDATE post.dbo.DP SET JC_D=(SELECT JOBCARDNO FROM DCL.nregs_jobcard_acctno WHERE ACCTNO =DP.ACCTNO  AND SCHEME_D in ('SB','SDS')) WHERE man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "Jobcards", 5000)
        ' Minor_D becomes 1 or NULL, never 0; the final cleanup clears nominee fields only where
        ' it equals 1.
        Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT 1 FROM DCL.INDEXREG WHERE Acctno =DP.Acctno  AND minor='Y') WHERE man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "Minor Accounts")

        Churn.StopTrace()
        ' The RD block repeats the nominee steps with SCHEME 'RD', under the same one-row and
        ' NULL-on-no-match rules.
        Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO =DP.ACCTNO  AND SCHEME='RD' AND STATUS='R') WHERE man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Nomn.Regn.", 10000)
        Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO =DP.ACCTNO   AND SCHEME='RD' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Nomn.Count", 10000)
        ' Discont_D starts as Y only when the rdindex REMARKS is exactly DISCONTINUED, and as N
        ' otherwise. The default calculation further down can still raise it to Y.
        Churn.ExecQry("UPDATE post.dbo.DP SET Discont_D=(SELECT CASE REMARKS WHEN 'DISCONTINUED' THEN 'Y' ELSE 'N' END FROM dcl.rdindex WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Status")
        ' RD has no NJ or BJ mapping: only JA and JB keep a joint mode, and everything else
        ' becomes S.
        Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' ELSE 'S'  END FROM dcl.rdindex WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Mode of Operation")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='RD' AND MODE_D='S'", "GenList(RD)", "Account Holders(1)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'E' and SCHEME_D='RD' AND MODE_D<>'S'", "GenList(RD)", "Account Holders(2)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE man_ed = 'E' and SCHEME_D='RD' AND MODE_D<>'S' AND ACCTNO IN (select distinct acctno from dcl.comnindx where SCHEME='RD' and len(rtrim(name3))>1 and acctno in(select acctno from DP WHERE SCHEME_D='RD'))", "GenList(RD)", "Account Holders(3)")
        ' RD history counts every rdjrnl row, with no cutoff date.
        Churn.ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM dcl.rdjrnl WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "History", 5000)
        ' Same join form as SB: only RD branch rows whose scheme matches Scheme_D are applied, and
        ' unmatched accounts keep their old BO_D.
        Churn.ExecQry("UPDATE post.dbo.DP SET  BO_D = b.branch_name from DP a inner join (select SCHEME, acctno,branch_name  from dcl.bo_details where scheme = 'RD') B ON A.Acctno = B.acctno AND A.Scheme_D collate database_default = B.SCHEME  collate database_default and man_ed = 'E' ", "GenList(RD)", "BO Details", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT TOP 1 AGENTCODE from dcl.accountopen_through_agent WHERE SCHEME='RD' AND acctno=dp.acctno  and agentcode in (select distinct authority_no from dcl.nsc_agents) ORDER BY TRANSDATE desc) where man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Agents", 5000)
        ' DLT_D is the latest LOTDate in rdjrnl and falls back to OPENDT_D in the next step.
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(LOTDate) FROM dcl.rdjrnl where acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "DLT", 10000)
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'E' and SCHEME_D='RD' AND DLT_D IS NULL", "GenList(RD)", "DLT / OpenDate")
        ' Two-step balance: this step stores the highest MNTHCNT in Balance_D, and the next step
        ' overwrites it with a product read through RDINDEX.
        Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT MAX(MNTHCNT) FROM dcl.rdjrnl WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Balance", 10000)
        ' BALANCE_D in the subquery is not qualified by a table. If RDINDEX has no column of that
        ' name, it resolves to DP's own Balance_D from the previous step, giving instalments times
        ' monthly deposit: for example, 14 × 500 = 7000. An account absent from RDINDEX ends with
        ' NULL.
        Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT BALANCE_D*MNTHLYDEP FROM DCL.RDINDEX WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Balances", 10000)
        ' Stores the account's own number when rdmisc has a loan entry (transtype L) for it and
        ' the account is in neither closed-loan list. The first list holds accounts with an
        ' interest row at zero balance that also have a Paid Partially or Paid Fully row at zero
        ' balance. The second holds accounts with a Paid Fully row at zero balance and a positive
        ' loanint. The value acts as a non-NULL marker that the loan-balance step at the end of
        ' this block tests.
        Churn.ExecQry("UPDATE post.dbo.DP SET LinkAC_D=(select distinct acctno from dcl.rdmisc where transtype='L' and ACCTNO= dp.acctno and acctno not in ((select distinct acctno from  post.dcl.rdmisc where  remarks in ('INT ON LOAN','INTEREST PAID') and balance = 0 and amount > 0 and acctno in  (select distinct acctno from post.dcl.rdmisc where remarks in ('Paid Partially','Paid Fully') and balance = 0) ) union all select distinct acctno from post.dcl.rdmisc  where  remarks  in ('Paid Fully') and balance =  0 and loanint  > 0) ) WHERE man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Loans", 5000)
        ' Dflt_D is the number of months from the open date to monthEnd minus the highest
        ' instalment count. Example: DATEDIFF gives 20 and MNTHCNT peaks at 13, so Dflt_D is 7.
        ' DATEDIFF(m) counts month boundaries crossed, not whole months. An account with no rdjrnl
        ' rows gets NULL, because the MAX is NULL.
        Churn.ExecQry("UPDATE post.dbo.DP SET Dflt_D=(select datediff(m,opendt_D," & monthEnd & ")-(select max(mnthcnt) from dcl.rdjrnl where acctno=dp.acctno)) WHERE man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Default", 5000)
        ' An account paid ahead shows a negative gap, which is floored at 0 here. NULL values fail
        ' the < 0 test and stay NULL.
        Churn.ExecQry("UPDATE post.dbo.DP SET Dflt_D=0 WHERE DFLT_D<0 AND man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Defaults")
        Churn.ExecQry("UPDATE post.dbo.DP SET dflt_d=(select (datediff(m,opendt_d," & monthEnd & ")-(select max(mnthcnt) from dcl.rdjrnl where acctno=dp.acctno))) where man_ed = 'E' and scheme_d='RD' and dflt_d is null", "GenList(RD)", "Discontinued")
        ' More than five missed months marks the account as discontinued, overriding an N set from
        ' rdindex. With the gap of 7 above, Discont_D becomes Y; a gap of exactly 5 leaves it
        ' unchanged.
        Churn.ExecQry("UPDATE post.dbo.DP SET Discont_D='Y' WHERE DFLT_D>5 AND man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Discontinued", 5000)
        ' For RD the account is the target of a standing instruction, so the source account
        ' FACCTNO is stored. MIS, SCS and TD instead store the target of instructions they
        ' originate. Rows with Discont_D Y are skipped, and so are rows where it is NULL, because
        ' <> against NULL is never true. Skipped rows keep their old SIAc_D.
        Churn.ExecQry("UPDATE post.dbo.DP SET SIAc_D=(SELECT FACCTNO FROM DCL.SI_REG WHERE TACCTYPE='RD' AND TACCTNO  =DP.ACCTNO ) WHERE man_ed = 'E' and SCHEME_D='RD' and discont_D<>'Y'", "GenList(RD)", "SI Links", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT 1 FROM DCL.rdindex WHERE Acctno=DP.Acctno AND minor='Y') WHERE man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Minors", 5000)
        ' For accounts marked as having a loan above, takes the balance on the rdmisc row holding
        ' the highest SEQNO among loan entries. Accounts without LinkAC_D keep their prior
        ' UnpdInt_D.
        Churn.ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(select balance from dcl.rdmisc where acctno=dp.acctno and seqno= (select max(seqno) from dcl.rdmisc where acctno=dp.acctno and transtype = 'L' )) where man_ed = 'E' and scheme_D='RD' and linkac_d is not null", "GenList(RD)", "LoanBalance", 5000)
        Churn.StopTrace()
        ' The MIS block follows the same nominee, mode and holder order as RD, and reads the mode
        ' from mindxreg.
        Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO =DP.ACCTNO   AND SCHEME='MIS' AND STATUS='R') WHERE man_ed = 'E' and SCHEME_D='MIS'", "GenList(MIS)", "Nomn.Regn.", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO =DP.ACCTNO  AND SCHEME='MIS' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'E' and SCHEME_D='MIS'", "GenList(MIS)", "Nomn.Count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' ELSE 'S'  END FROM dcl.mindxreg WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='MIS'", "GenList(MIS)", "Mode of Operation")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='MIS' AND MODE_D='S'", "GenList(MIS)", "Account Holders(1)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'E' and SCHEME_D='MIS' AND MODE_D<>'S'", "GenList(MIS)", "Account Holders(2)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE man_ed = 'E' and SCHEME_D='MIS' AND MODE_D<>'S' AND ACCTNO IN (select distinct acctno from dcl.comnindx where SCHEME='MIS' and len(rtrim(name3))>1 and acctno in(select acctno from DP WHERE SCHEME_D='MIS'))", "GenList(MIS)", "Account Holders(3)", 5000)
        ' MIS history counts only mledger rows after a fixed cutoff date.
        Churn.ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM dcl.mledger WHERE ACCTNO=DP.ACCTNO and transdate>'03/31/2006') WHERE man_ed = 'E' and SCHEME_D='MIS'", "GenList(MIS)", "History", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET  BO_D = b.branch_name from DP a inner join (select SCHEME, acctno,branch_name  from dcl.bo_details where scheme = 'MIS') B ON A.Acctno = B.acctno AND A.Scheme_D collate database_default = B.SCHEME collate database_default and man_ed = 'E' ", "GenList(MIS)", "BO Details", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT TOP 1 AGENTCODE from dcl.accountopen_through_agent WHERE SCHEME='MIS' AND acctno=dp.acctno  and agentcode in (select distinct authority_no from dcl.nsc_agents) ORDER BY TRANSDATE desc) where man_ed = 'E' and SCHEME_D='MIS'", "GenList(MIS)", "Agents", 5000)
        ' The last transaction date is the newest TRANSDATE in mledger; the following step falls
        ' back to OPENDT_D.
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(TRANSDATE) FROM dcl.mledger where acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='MIS'", "GenList(MIS)", "DLT", 10000)
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'E' and SCHEME_D='MIS' AND DLT_D IS NULL", "GenList(MIS)", "DLT / OpenDate")
        ' The MIS balance is the DEPOSIT recorded in mindxreg, not a ledger figure.
        Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT DEPOSIT FROM dcl.mindxreg WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='MIS'", "GenList(MIS)", "Balance", 5000)
        ' MIS stores the target account of standing instructions that originate from it (FACCTYPE
        ' MIS), the opposite direction from RD.
        Churn.ExecQry("UPDATE post.dbo.DP SET SIAc_D=(SELECT TACCTNO FROM DCL.SI_REG WHERE FACCTYPE='MIS' AND FACCTNO =DP.ACCTNO ) WHERE man_ed = 'E' and SCHEME_D='MIS'", "GenList(MIS)", "SI Links", 5000)
        ' Unpaid interest is filled in five passes. Each later pass touches only rows that are
        ' still NULL, so the first pass that applies wins. This first pass sets 0 for accounts
        ' whose highest MNTHCNT exceeds 71, that is 72 or more monthly entries. The account list
        ' inside the IN comes only from man_ed = 'E' MIS rows.
        Churn.ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=0 WHERE SCHEME_D='MIS' AND Acctno IN (SELECT Acctno FROM DCL.MLEDGER WHERE ACCTNO IN (SELECT ACCTNO FROM DP WHERE man_ed = 'E' and SCHEME_D='MIS') GROUP BY Acctno HAVING MAX(MNTHCNT)>71)", "GenList(MIS)", "Interest Due(1)", 5000)
        ' Applies to accounts under 73 months whose opening day of month is after nxDay. The
        ' months due are DATEDIFF(MONTH, opendate, nxtWDay) minus 1 minus the highest MNTHCNT,
        ' multiplied by INTEREST. Example: 10 months elapsed, 7 entries and INTEREST 500 give
        ' (10-1-7)×500 = 1000. Accounts with no mledger rows drop out of the inner join and stay
        ' NULL.
        Churn.ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(SELECT (DATEDIFF(MONTH,opendate," & nxtWDay & " )-1-totmonth)*INTEREST FROM DCL.mindxreg M,(select ACCTNO,MAX(mnthcnt) as totmonth from dcl.mledger group by acctno) L WHERE M.acctno=L.acctno AND M.acctno=DP.Acctno) WHERE man_ed = 'E' and SCHEME_D='MIS' AND UnpdInt_D IS NULL AND DAY(opendt_D)>" & nxDay & " AND DATEDIFF(MONTH,opendt_d," & nxtWDay & " )<73", "GenList(MIS)", "Interest Due(2)", 10000)
        ' For an opening day before nxDay there is no minus one, so the same example gives
        ' (10-7)×500 = 1500. The day tests >, < and = across these three passes split accounts by
        ' opening day, so at most one of them applies to an account.
        Churn.ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(SELECT (DATEDIFF(MONTH,opendate," & nxtWDay & " )-totmonth)*INTEREST FROM DCL.mindxreg M,(select ACCTNO,MAX(mnthcnt) as totmonth from dcl.mledger group by acctno) L WHERE M.acctno=L.acctno AND M.acctno=DP.Acctno) WHERE man_ed = 'E' and SCHEME_D='MIS' AND UnpdInt_D IS NULL AND DAY(opendt_D)<" & nxDay & "  AND DATEDIFF(MONTH,opendt_d," & nxtWDay & " )<73", "GenList(MIS)", "Interest Due(3)", 10000)
        ' An opening day equal to nxDay is treated like the later-day case and subtracts one
        ' month: (10-7-1)×500 = 1000 in the example.
        Churn.ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(SELECT (DATEDIFF(MONTH,opendate," & nxtWDay & " )-totmonth-1)*INTEREST FROM DCL.mindxreg M,(select ACCTNO,MAX(mnthcnt) as totmonth from dcl.mledger group by acctno) L WHERE M.acctno=L.acctno AND M.acctno=DP.Acctno) WHERE man_ed = 'E' and SCHEME_D='MIS' AND UnpdInt_D IS NULL AND DAY(opendt_d)=" & nxDay & "  AND DATEDIFF(MONTH,opendt_d," & nxtWDay & " )<73", "GenList(MIS)", "Interest Due(4)", 10000)
        ' Accounts over 71 months get (72 - highest MNTHCNT) × INTEREST, which caps the payouts at
        ' 72. A DATEDIFF of exactly 72 also passes < 73 and is filled first by a day-based pass,
        ' so this pass reaches only 73 months and beyond, plus rows those passes left NULL.
        ' Example: 80 months and 70 entries at INTEREST 500 give 1000.
        Churn.ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(SELECT (72-totmonth)*INTEREST FROM DCL.mindxreg M,(select ACCTNO,MAX(mnthcnt) as totmonth from dcl.mledger group by acctno) L WHERE M.acctno=L.acctno AND M.acctno=DP.Acctno) WHERE man_ed = 'E' and SCHEME_D='MIS' AND UnpdInt_D IS NULL AND DATEDIFF(MONTH,opendt_d," & nxtWDay & " )>71", "GenList(MIS)", "Interest Due(5)", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT 1 FROM DCL.mindxreg WHERE Acctno=DP.Acctno AND minor='Y') WHERE man_ed = 'E' and SCHEME_D='MIS'", "GenList(MIS)", "Minors", 5000)

        Churn.StopTrace()
        Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='SCS' AND STATUS='R') WHERE man_ed = 'E' and SCHEME_D='SCS'", "GenList(SCS)", "Nomn.Regn.", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='SCS' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'E' and SCHEME_D='SCS'", "GenList(SCS)", "Nomn.Count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' ELSE 'S'  END FROM dcl.SCS_INDEX WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='SCS'", "GenList(SCS)", "Mode of Operation")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='SCS' AND MODE_D='S'", "GenList(SCS)", "Account Holders(1)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'E' and SCHEME_D='SCS' AND MODE_D<>'S'", "GenList(SCS)", "Account Holders(2)")
        ' SCS history counts ledger rows whose withdraw_on is after a fixed cutoff date; rows with
        ' a NULL withdraw_on are not counted.
        Churn.ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM dcl.SCS_LEDGER WHERE ACCTNO=DP.ACCTNO and withdraw_on>'03/31/2005') WHERE man_ed = 'E' and SCHEME_D='SCS'", "GenList(SCS)", "History", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET  BO_D = b.branch_name from DP a inner join (select SCHEME, acctno,branch_name  from dcl.bo_details  where scheme = 'SCS') B ON A.Acctno = B.acctno AND A.Scheme_D collate database_default = B.SCHEME collate database_default and man_ed = 'E' ", "GenList(SCS)", "BO Details", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT TOP 1 AGENTCODE from dcl.accountopen_through_agent WHERE SCHEME='SCS' AND acctno=dp.acctno and agentcode in (select distinct authority_no from dcl.nsc_agents) order by transdate) where man_ed = 'E' and SCHEME_D='SCS'", "Agents", "UIDAI", 5000)
        ' DLT_D is the latest non-NULL withdraw_on. The GROUP BY yields no row for accounts that
        ' have none, so the next step falls back to OPENDT_D.
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(withdraw_on) FROM dcl.SCS_LEDGER where acctno=dp.acctno AND WITHDRAW_ON IS NOT NULL GROUP BY ACCTNO) where man_ed = 'E' and SCHEME_D='SCS'", "GenList(SCS)", "DLT", 10000)
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'E' and SCHEME_D='SCS' AND DLT_D IS NULL", "GenList(SCS)", "DLT / OpenDate")
        ' The SCS balance is the deposit amount DEPAMT from SCS_INDEX.
        Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT DEPAMT FROM dcl.SCS_INDEX WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='SCS'", "GenList(SCS)", "Balance", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET SIAc_D=(SELECT TACCTNO FROM DCL.SI_REG WHERE FACCTYPE='SCS' AND FACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='SCS'", "GenList(SCS)", "UIDAI")
        ' Sums the withdraw amounts still marked draw_status N whose eligible_date is before
        ' nxtWDay. Example: two undrawn rows of 1200 each give 2400. With no such rows the result
        ' is NULL, which the next step turns into 0, so the two steps must keep this order.
        Churn.ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(SELECT SUM(withdraw) FROM DCL.scs_ledger WHERE draw_status='N' and eligible_date<" & nxtWDay & "  AND Acctno=DP.Acctno GROUP BY ACCTNO) WHERE man_ed = 'E' and SCHEME_D='SCS' ", "GenList(SCS)", "UIDAI")
        Churn.ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=0 WHERE UnpdInt_D IS NULL AND man_ed = 'E' and SCHEME_D='SCS'", "GenList(SCS)", "UIDAI")
        ' For SCS, PAN_D holds the document number only when SCS_INDEX records the document type
        ' as PAN; the UIDAI append done for SB does not apply here.
        Churn.ExecQry("UPDATE post.dbo.DP SET PAN_D=(SELECT DOCNO FROM DCL.scs_index WHERE ACCTNO=DP.ACCTNO AND DOCTYPE='PAN') WHERE man_ed = 'E' and SCHEME_D='SCS'", "GenList(SCS)", "UIDAI")
        ' tdsYear is inserted as a whole condition after AND, so it must be a complete predicate
        ' over tds_exemption columns. TDS_D becomes Y when an exemption row matches and NULL
        ' otherwise. More than one matching row would fail the statement.
        Churn.ExecQry("UPDATE post.dbo.DP SET TDS_D=(SELECT 'Y' FROM DCL.tds_exemption WHERE Acctno=DP.Acctno AND " & tdsYear & ") WHERE man_ed = 'E' and SCHEME_D='SCS'", "GenList(SCS)", "UIDAI")

        Churn.StopTrace()
        ' PPF reads nominees from its own PPF_NOMINEE_INFO table, with no scheme filter and with
        ' NOMNO in place of NOMINEENO.
        Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMNO) FROM DCL.PPF_NOMINEE_INFO WHERE ACCTNO=DP.ACCTNO AND STATUS='R') WHERE man_ed = 'E' and SCHEME_D='PPF'", "GenList(PPF)", "Nomn.Regn.", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMNO) FROM DCL.PPF_NOMINEE_INFO WHERE ACCTNO=DP.ACCTNO AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'E' and SCHEME_D='PPF'", "GenList(PPF)", "Nomn.Count", 5000)
        ' Every PPF row is treated as single-holder: MODE_D S and Hold_D 1 are set without any
        ' lookup.
        Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D='S' WHERE man_ed = 'E' and SCHEME_D='PPF'", "GenList(PPF)", "Mode of Operation(S)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='PPF'", "GenList(PPF)", "Account Holders")
        ' PPF history counts every ledger row except those with transtype TI, with no date cutoff.
        Churn.ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM dcl.PPF_LEDGER WHERE ACCTNO=DP.ACCTNO and transtype <>  'TI') WHERE man_ed = 'E' and SCHEME_D='PPF'", "GenList(PPF)", "History", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET  BO_D = b.branch_name from DP a inner join (select SCHEME, acctno,branch_name  from dcl.bo_details  where scheme = 'PPF') B ON A.Acctno = B.acctno AND A.Scheme_D collate database_default = B.SCHEME collate database_default and man_ed = 'E' ", "GenList(PPF)", "BO Details")
        Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT TOP 1 AGENTCODE from dcl.accountopen_through_agent WHERE SCHEME='PPF' AND acctno=dp.acctno and agentcode in (select distinct authority_no from dcl.nsc_agents) order by transdate desc) where man_ed = 'E' and SCHEME_D='PPF'", "GenList(PPF)", "Agents", 5000)
        ' DLT_D is the newest ibbdate in PPF_LEDGER and falls back to OPENDT_D in the next step.
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(ibbdate) FROM dcl.PPF_LEDGER where acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='PPF'", "GenList(PPF)", "DLT", 1000)
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'E' and SCHEME_D='PPF' AND DLT_D IS NULL", "GenList(PPF)", "DLT / OpenDate")
        ' Same closing-balance rule as SB, but ordered by TRANSNO: the balance on the highest
        ' TRANSNO within the latest lotDATE.
        Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT BALANCE FROM DCL.PPF_LEDGER WHERE ACCTNO=DP.ACCTNO AND TRANSNO IN (SELECT MAX(TRANSNO) FROM DCL.PPF_LEDGER WHERE ACCTNO=DP.ACCTNO AND lotDATE IN (SELECT MAX(lotDATE) FROM DCL.PPF_LEDGER WHERE ACCTNO=DP.ACCTNO))) WHERE man_ed = 'E' and SCHEME_D='PPF'", "GenList(PPF)", "Balance", 10000)
        ' In this block JC_D receives the UIDAI number rather than a job card number; the KVP,
        ' KVN, NS8, TD, N92, N87 and NS9 steps do the same.
        Churn.ExecQry("UPDATE post.dbo.DP SET JC_D=(SELECT UIDNO FROM DCL.UIDAI WHERE ACCTNO=DP.ACCTNO AND SCHEME='PPF' AND POCODE=" & poCode & " ) WHERE man_ed = 'E' and SCHEME_D='PPF'", "GenList(PPF)", "UIDAI", 5000)
        ' Minor_D is set to 1 only where ACTYPE_D is M; the other PPF rows keep whatever Minor_D
        ' they had.
        Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=1 WHERE man_ed = 'E' and SCHEME_D='PPF' and ACTYPE_D='M'", "GenList(PPF)", "Minors")
        ' LinkAC_D marks an open loan: the account number is stored when ppf_loandet has a loan
        ' whose status is neither LF nor IP. Several such loans still give one value because of
        ' DISTINCT.
        Churn.ExecQry("UPDATE post.dbo.DP SET LinkAC_D=(select distinct acctno from dcl.ppf_loandet where status not in ('LF','IP') and acctno=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='PPF'", "GenList(PPF)", "Loans", 5000)
        ' For accounts marked with a loan, takes the balance of the loan with the latest loandate;
        ' two loans on that same date would return two rows and fail.
        Churn.ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(select balance from dcl.ppf_loandet where acctno=DP.ACCTNO and loandate=(select max(loandate) from dcl.ppf_loandet where acctno=DP.ACCTNO)) where man_ed = 'E' and scheme_d='PPF' and linkac_d is not null", "GenList(PPF)", "LoanBalance", 5000)
        Churn.StopTrace()
        ' Before any KVP lookup, this aligns each kvp_gardfile keydate with the binder transdate
        ' for the same serial number. Only rows whose total_amt is NULL and whose dates differ are
        ' changed, and the change is applied back by prefix and suffix. It must run first, because
        ' OpenDt_D, Pledge_D and Balance_D below read or match keydate.
        Churn.ExecQry("update  dcl.kvp_gardfile set keydate = b.bitransdate from dcl.kvp_gardfile a inner join (select prefix,suffix,bitransdate  from (select  slno as bislno,transdate as bitransdate from dcl.kvp_binder  )  a inner join (select prefix,suffix,slno as gaslno,keydate as gatransdate from dcl.kvp_gardfile where total_amt is null) b  on a.bislno  = b.gaslno where bitransdate <> gatransdate ) b on a.prefix = b.prefix and a.suffix = b.suffix", "", "", 5000)
        ' KVP and KVN share the KVP binder, gardfile and address tables. KVP rows read only
        ' entries dated up to one fixed cutoff, and KVN rows only entries from a later cutoff
        ' onward, which keeps the two schemes apart.
        Churn.ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT NAME1 FROM dcl.KVP_BINDER WHERE SLNO=DP.ACCTNO and transdate <='11/30/2011') WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Name")
        ' OpenDt_D is the keydate of a gardfile row whose remarks start with one of the listed
        ' prefixes, each tested as its own LIKE pattern. No match leaves OpenDt_D NULL, which then
        ' empties DLT_D and makes the pledge and balance matches below find nothing.
        Churn.ExecQry("UPDATE post.dbo.DP SET OpenDt_D=(SELECT top 1 keydate FROM dcl.kvp_gardfile WHERE  keydate <='11/30/2011' and SLNO=DP.ACCTNO and (remarks like'PURCHASED%' or remarks like 'UNPLEDGED%' or remarks like 'Original%' or remarks like 'PLEDGED%' or remarks like 'DUPLICATE%')) WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "OpenDate")
        ' The address is the trimmed Addr1 of the account's address-book row; the next step takes
        ' the PIN from the same table.
        Churn.ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(Addr1))  FROM dcl.kvp_addrbook WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Address")
        Churn.ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM dcl.kvp_addrbook  WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Pin")
        Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='KVP' AND STATUS='R') WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Nomn.Regn.")
        Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='KVP' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Nomn.Count")
        ' ACTYPE_D is taken from the binder and then copied unchanged into MODE_D, so the holder
        ' steps compare the binder's account type code directly with S.
        Churn.ExecQry("UPDATE post.dbo.DP SET ACTYPE_D=(SELECT top 1 ACTYPE FROM dcl.KVP_BINDER WHERE  transdate <='11/30/2011' and slno=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Account Type")
        Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D=actype_d WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Mode of Operation")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='KVP' AND MODE_D='S'", "GenList(KVP)", "Account Holders(1)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'E' and SCHEME_D='KVP' AND MODE_D<>'S'", "GenList(KVP)", "Account Holders(2)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE man_ed = 'E' and SCHEME_D='KVP' AND MODE_D<>'S' AND ACCTNO IN (select distinct acctno from dcl.comnindx where SCHEME='KVP' and len(rtrim(name3))>1 and acctno in(select Acctno FROM DP WHERE SCHEME_D='KVP'))", "GenList(KVP)", "Account Holders(3)")
        ' These certificates have no transaction ledger in this method, so DLT_D is simply the
        ' open date for every KVP row.
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "DLT")
        Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT TOP 1 AGENTCODE from dcl.accountopen_through_agent WHERE SCHEME='KVP' AND acctno=dp.acctno and agentcode in (select distinct authority_no from dcl.nsc_agents) order by transdate) where man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Agents")
        ' Pledge_D is 1 when a PLEDGED gardfile row matches this certificate: the trimmed PREFIX
        ' followed by the trimmed SUFFIX must equal CC_D, and the keydate must equal OPENDT_D.
        ' Example: PREFIX 'AB ' and SUFFIX 123 build 'AB123'. It relies on OpenDt_D above and on
        ' the keydate alignment at the start of the block.
        Churn.ExecQry("UPDATE post.dbo.DP SET Pledge_D=(SELECT 1 FROM DCL.KVP_GARDFILE WHERE REMARKS='PLEDGED'  and keydate <='11/30/2011' AND SLNO=DP.ACCTNO AND RTRIM(PREFIX) collate database_default +RTRIM(CAST(SUFFIX AS VARCHAR)) collate database_default =DP.CC_D collate database_default AND KEYDATE=DP.OPENDT_D) WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Pledge")
        ' Balance_D is the certificate denomination, found by the same prefix, suffix and keydate
        ' match as the pledge test.
        Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT TOP 1 DENOM FROM DCL.KVP_GARDFILE WHERE SLNO=DP.ACCTNO  and keydate <='11/30/2011' AND RTRIM(PREFIX) collate database_default  +RTRIM(CAST(SUFFIX AS VARCHAR)) collate database_default  =DP.CC_D collate database_default AND KEYDATE=DP.OPENDT_D) WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Balance")
        Churn.ExecQry("UPDATE post.dbo.DP SET JC_D=(SELECT UIDNO FROM DCL.UIDAI WHERE ACCTNO=DP.ACCTNO AND SCHEME='KVP' AND POCODE=" & poCode & " ) WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "UIDAI")
        ' TOP 1 1 lets several minor binder rows for one serial number still return a single
        ' value, so Minor_D is 1 or NULL.
        Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT TOP 1 1 FROM DCL.kvp_binder WHERE slno=DP.Acctno AND minor='Y'  and transdate <='11/30/2011' ) WHERE man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Minors")
        Churn.StopTrace()

        ' KVN repeats the KVP steps on the same tables with the date filter reversed; it has no
        ' keydate alignment of its own, so it relies on the one that runs for KVP.
        Churn.ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT NAME1 FROM dcl.KVP_BINDER WHERE SLNO=DP.ACCTNO and transdate >='11/18/2014') WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "Name", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET OpenDt_D=(SELECT top 1 keydate FROM dcl.kvp_gardfile WHERE  keydate >='11/18/2014' and SLNO=DP.ACCTNO and (remarks like'PURCHASED%' or remarks like 'UNPLEDGED%' or remarks like 'Original%' or remarks like 'PLEDGED%' or remarks like 'DUPLICATE%')) WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "OpenDate", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(Addr1))  FROM dcl.kvp_addrbook WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "Address", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM dcl.kvp_addrbook  WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "Pin", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='KVN' AND STATUS='R') WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "Nomn.Regn.", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='KVN' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "Nomn.Count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET ACTYPE_D=(SELECT top 1 ACTYPE FROM dcl.KVP_BINDER WHERE  transdate >='11/18/2014' and slno=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "Account Type", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D=actype_d WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "Mode of Operation")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='KVN' AND MODE_D='S'", "GenList(KVN)", "Account Holders(1)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'E' and SCHEME_D='KVN' AND MODE_D<>'S'", "GenList(KVN)", "Account Holders(2)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE man_ed = 'E' and SCHEME_D='KVN' AND MODE_D<>'S' AND ACCTNO IN (select distinct acctno from dcl.comnindx where SCHEME='KVN' and len(rtrim(name3))>1 and acctno in(select Acctno FROM DP WHERE SCHEME_D='KVN'))", "GenList(KVN)", "Account Holders(3)", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "DLT")
        Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT TOP 1 AGENTCODE from dcl.accountopen_through_agent WHERE SCHEME='KVN' AND acctno=dp.acctno and agentcode in (select distinct authority_no from dcl.nsc_agents) order by transdate) where man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "Agents", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Pledge_D=(SELECT 1 FROM DCL.KVP_GARDFILE WHERE REMARKS='PLEDGED'  and keydate >='11/18/2014' AND SLNO=DP.ACCTNO AND RTRIM(PREFIX) collate database_default +RTRIM(CAST(SUFFIX AS VARCHAR)) collate database_default =DP.CC_D collate database_default AND KEYDATE=DP.OPENDT_D) WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "Pledge", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT TOP 1 DENOM FROM DCL.KVP_GARDFILE WHERE SLNO=DP.ACCTNO  and keydate >='11/18/2014' AND RTRIM(PREFIX) collate database_default +RTRIM(CAST(SUFFIX AS VARCHAR)) collate database_default =DP.CC_D collate database_default AND KEYDATE=DP.OPENDT_D) WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "Balance")
        Churn.ExecQry("UPDATE post.dbo.DP SET JC_D=(SELECT UIDNO FROM DCL.UIDAI WHERE ACCTNO=DP.ACCTNO AND SCHEME='KVN' AND POCODE=" & poCode & " ) WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "UIDAI", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT TOP 1 1 FROM DCL.kvp_binder WHERE slno=DP.Acctno AND minor='Y'  and transdate >='11/18/2014' ) WHERE man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVN)", "Minors", 5000)

        Churn.StopTrace()

        ' NS8 rows read the NSC binder, gardfile and address tables with no date filter, after the
        ' same keydate alignment is applied to NSC_gardfile. The shared tables NOMINEEINFO,
        ' comnindx, accountopen_through_agent and UIDAI hold these accounts under scheme NSC
        ' rather than NS8.
        Churn.ExecQry("update  dcl.NSC_gardfile set keydate = b.bitransdate from dcl.NSC_gardfile a inner join (select prefix,suffix,bitransdate  from (select  slno as bislno,transdate as bitransdate from dcl.nsc_binder  )  a inner join (select prefix,suffix,slno as gaslno,keydate as gatransdate from dcl.nsc_gardfile where total_amt is null) b  on a.bislno  = b.gaslno where bitransdate <> gatransdate ) b on a.prefix = b.prefix and a.suffix = b.suffix", "", "", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT NAME1 FROM dcl.NSC_BINDER WHERE SLNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "Name", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET OpenDt_D=(SELECT top 1 keydate FROM dcl.NSC_gardfile WHERE SLNO=DP.ACCTNO and (remarks like'PURCHASED%' or remarks like 'UNPLEDGED%' or remarks like 'Original%' or remarks like 'PLEDGED%' or remarks like 'DUPLICATE%')) WHERE man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "OpenDate", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(Addr1))  FROM dcl.NSC_addrbook WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "Address", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM dcl.NSC_addrbook  WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "Pin", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='NSC' AND STATUS='R') WHERE man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "Nomn.Regn.", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='NSC' AND STATUS='R' GROUP BY ACCTNO) WHERE  man_ed = 'E' and  SCHEME_D='NS8'", "GenList(NSC)", "Nomn.Count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET ACTYPE_D=(SELECT top 1 NSCTYPE FROM dcl.NSC_BINDER WHERE slno=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "Account Type", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D=actype_d WHERE man_ed = 'E' and SCHEME_D='NS8' ", "GenList(NSC)", "Mode of Operation")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='NS8' AND MODE_D='S'", "GenList(NSC)", "Account Holders(1)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'E' and SCHEME_D='NS8' AND MODE_D<>'S'", "GenList(NSC)", "Account Holders(2)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE man_ed = 'E' and SCHEME_D='NS8' AND MODE_D<>'S' AND ACCTNO IN (select distinct acctno from dcl.comnindx where SCHEME='NSC' and len(rtrim(name3))>1 and acctno in(select Acctno FROM DP WHERE SCHEME_D='NS8'))", "GenList(NSC)", "Account Holders(3)", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT TOP 1 AGENTCODE from dcl.accountopen_through_agent WHERE SCHEME='NSC' AND acctno=dp.acctno and agentcode in (select distinct authority_no from dcl.nsc_agents) order by transdate) where man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "Agents", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "DLT")
        ' There is no keydate condition here, unlike KVP: a PLEDGED row for the serial number and
        ' certificate code sets the flag whatever its date.
        Churn.ExecQry("UPDATE post.dbo.DP SET Pledge_D=(SELECT 1 FROM DCL.NSC_GARDFILE WHERE REMARKS='PLEDGED' AND SLNO=DP.ACCTNO AND RTRIM(PREFIX) collate database_default +RTRIM(CAST(SUFFIX AS VARCHAR)) collate database_default =DP.CC_D  collate database_default ) WHERE man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "Pledge", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT TOP 1 DENOM FROM DCL.NSC_GARDFILE WHERE SLNO=DP.ACCTNO AND RTRIM(PREFIX) collate database_default +RTRIM(CAST(SUFFIX AS VARCHAR)) collate database_default  =DP.CC_D collate database_default ) WHERE man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "Balance", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET JC_D=(SELECT UIDNO FROM DCL.UIDAI WHERE ACCTNO=DP.ACCTNO AND SCHEME='NSC' AND POCODE=" & poCode & " ) WHERE man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "UIDAI", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT TOP 1 1 FROM DCL.NSC_binder WHERE slno=DP.Acctno AND minor='Y') WHERE man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "Minors", 5000)
        Churn.StopTrace()
        ' In the TD block the mode comes from the ACCTTYPE column of TD_INDEXREG; otherwise the
        ' nominee, mode and holder order matches RD.
        Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='TD' AND STATUS='R') WHERE man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "Nomn.Regn.", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='TD' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "Nomn.Count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACCTTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' ELSE 'S'  END FROM dcl.TD_INDEXREG WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "Mode of Operation", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='TD' AND MODE_D='S'", "GenList(TD)", "Account Holders(1)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'E' and SCHEME_D='TD' AND MODE_D<>'S'", "GenList(TD)", "Account Holders(2)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE man_ed = 'E' and SCHEME_D='TD' AND MODE_D<>'S' AND ACCTNO IN (select distinct acctno from dcl.comnindx where SCHEME='TD' and len(rtrim(name3))>1 and acctno in(select acctno from DP WHERE SCHEME_D='TD'))", "GenList(TD)", "Account Holders(1)", 5000)
        ' TD history counts ledger rows after a fixed cutoff date.
        Churn.ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM dcl.TD_LEDGER WHERE ACCTNO=DP.ACCTNO AND lotdate >'03/31/2008') WHERE man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "History", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET  BO_D = b.branch_name from DP a inner join (select SCHEME, acctno,branch_name  from dcl.bo_details  where  scheme = 'TD') B ON A.Acctno = B.acctno AND A.Scheme_D collate database_default = B.SCHEME collate database_default and man_ed = 'E' ", "GenList(TD)", "BO Details", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT TOP 1 AGENTCODE from dcl.accountopen_through_agent WHERE acctno=dp.acctno AND SCHEME='TD' and agentcode in (select distinct authority_no from dcl.nsc_agents) order by transdate) where man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "Agents", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(LOTDATE) FROM dcl.TD_LEDGER where acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "DLT", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'E' and SCHEME_D='TD' AND DLT_D IS NULL", "GenList(TD)", "DLT / OpenDate")
        Churn.ExecQry("UPDATE post.dbo.DP SET JC_D=(SELECT UIDNO FROM DCL.UIDAI WHERE ACCTNO=DP.ACCTNO AND SCHEME='TD' AND POCODE=" & poCode & " ) WHERE man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "UIDAI", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET SIAc_D=(SELECT TACCTNO FROM DCL.SI_REG WHERE FACCTYPE='TD' AND FACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "SI Links", 5000)
        ' TD takes Pledge_D from REMARKS on the index row itself rather than from a certificate
        ' file.
        Churn.ExecQry("UPDATE post.dbo.DP SET Pledge_D=(SELECT 1 FROM DCL.td_indexreg WHERE REMARKS='PLEDGED' AND ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "Pledge", 5000)
        ' Sums the interest on withdraw rows still marked N whose due date is before nxtWDay;
        ' ISNULL makes a NULL amount count as 0. Example: amounts of 300 and NULL give 300. Unlike
        ' SCS, no step turns a NULL result into 0, so accounts with nothing due keep NULL.
        Churn.ExecQry("UPDATE post.dbo.DP SET UnpdInt_D=(SELECT SUM(isnull(INT_AMT,0)) FROM DCL.td_withdraw WHERE Acctno=DP.Acctno AND int_status='N' AND due_date<" & nxtWDay & "  GROUP BY Acctno) WHERE man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "Interest Due", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT 1 FROM DCL.td_indexreg WHERE Acctno=DP.Acctno AND minor='Y') WHERE man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "Minors", 5000)
        Churn.StopTrace()
        ' N92 takes name, address and PIN from the nss_customer row with custid 1, trimmed on both
        ' sides; other customer rows are not read.
        Churn.ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT rtrim(ltrim(name)) FROM DCL.nss_customer WHERE ACCTNO=DP.ACCTNO and custid=1) WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "Name", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(ADDR)) FROM DCL.nss_customer WHERE ACCTNO=DP.ACCTNO and custid=1) WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "Address", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM DCL.NSS_CUSTOMER WHERE ACCTNO=DP.ACCTNO and custid=1) WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "Pin", 5000)
        ' N92 has no open-date fallback, so DLT_D stays NULL for accounts without ledger rows.
        Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(TRANSDATE) FROM DCL.NSS_ledger WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "DLT", 5000)
        ' Nominees come from NSS_NOMINEEINFO with no status filter, so every listed nominee
        ' counts.
        Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMNO) FROM DCL.NSS_NOMINEEINFO WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "Nomn.Regn.", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMNO) FROM DCL.NSS_NOMINEEINFO WHERE ACCTNO=DP.ACCTNO GROUP BY ACCTNO) WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "Nomn.Count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' ELSE 'S'  END FROM DCL.NSS_INDEXREG WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "Mode of Operation", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='N92' AND MODE_D='S'", "GenList(N92)", "Account Holders(1)")
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'E' and SCHEME_D='N92' AND MODE_D<>'S'", "GenList(N92)", "Account Holders(2)")
        ' The shared tables hold these accounts under scheme NSS, not N92; the outer WHERE alone
        ' limits which DP rows change.
        Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE man_ed = 'E' and SCHEME_D='N92' AND MODE_D<>'S' AND ACCTNO IN (select distinct acctno from dcl.comnindx where SCHEME='NSS' and len(rtrim(name3))>1)", "GenList(N92)", "Account Holders(3)", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM DCL.NSS_LEDGER WHERE ACCTNO=DP.ACCTNO AND transdate >='03/31/2010') WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "History", 5000)
        ' Unlike the join-based branch updates, this scalar subquery sets BO_D to NULL for
        ' accounts without a branch row.
        Churn.ExecQry("UPDATE post.dbo.DP SET BO_D=(SELECT BRANCH_NAME FROM DCL.BO_DETAILS WHERE SCHEME='NSS' AND ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "BO Details", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT top 1 AGENTCODE from dcl.accountopen_through_agent where SCHEME='NSS' AND acctno=dp.acctno and agentcode in (select distinct authority_no from dcl.nsc_agents) order by transdate) where man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "Agents", 5000)
        ' The closing balance follows the SB rule: the latest TRANSDATE, then the highest SEQNO on
        ' that date.
        Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT BALANCE FROM DCL.NSS_LEDGER WHERE ACCTNO=DP.ACCTNO AND SEQNO IN (SELECT MAX(SEQNO) FROM DCL.NSS_LEDGER WHERE ACCTNO=DP.ACCTNO AND TRANSDATE IN (SELECT MAX(TRANSDATE) FROM DCL.NSS_LEDGER WHERE ACCTNO=DP.ACCTNO))) WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "Balance", 10000)
        Churn.ExecQry("UPDATE post.dbo.DP SET JC_D=(SELECT UIDNO FROM DCL.UIDAI WHERE ACCTNO=DP.ACCTNO AND SCHEME='NSS' AND POCODE=" & poCode & " ) WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "UIDAI", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT 1 FROM DCL.nss_customer WHERE Acctno=DP.Acctno AND minor='Y') WHERE man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "Minors", 5000)
        Churn.StopTrace()
        ' The DS and N87 steps run only when tdisc equals 1; otherwise those rows keep whatever
        ' these columns held.
        If tdisc = 1 Then
            ' DS rows in DP are keyed by old account numbers, while the manual_sbdisc tables use
            ' new ones. Each DS step therefore joins through the mapping table (scheme DS) and
            ' renames newacctno back to oldacctno before matching DP.ACCTNO. Address and PIN come
            ' from the customer row with custid '1'.
            Churn.ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(ADDR)) FROM (select  oldacctno as acctno, addr from (select acctno,addr from dcl.manual_sbdisc_customer where  custid = '1') a,(select oldacctno    ,newacctno  from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b where a.acctno = b.newacctno)  a  WHERE ACCTNO=DP.ACCTNO ) WHERE man_ed = 'E' and SCHEME_D='DS'", "GenList(CDS)", "Address", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET pin_D=(SELECT rtrim(ltrim(pincode)) FROM (select  oldacctno as acctno, pincode from (select acctno,pincode from dcl.manual_sbdisc_customer where  custid = '1') a,(select oldacctno    ,newacctno  from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b where a.acctno = b.newacctno)  a  WHERE ACCTNO=DP.ACCTNO ) WHERE man_ed = 'E' and SCHEME_D='DS'", "GenList(CDS)", "Pincode", 5000)
            ' Hold_D is the highest custid among the account's customer rows, converted to int;
            ' for example, customers 1 and 2 give 2. This step reads the customer and mapping
            ' tables through the mde database name rather than the current database.
            Churn.ExecQry("UPDATE post.dbo.DP SET hold_d =(SELECT max(custid) FROM (select  oldacctno as acctno, custid  from (select acctno,convert(int,custid) as custid from mde.dcl.manual_sbdisc_customer) a ,(select oldacctno    ,newacctno  from mde.dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b where a.acctno = b.newacctno)  a  WHERE  ACCTNO=DP.ACCTNO ) WHERE man_ed = 'E' and SCHEME_D='DS'", "GenList(CDS)", "Holder", 5000)
            ' History is the number of mapped ledger rows minus one: 5 rows give 4, and an account
            ' with none gives -1, since COUNT returns 0.
            Churn.ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT (COUNT(ACCTNO)-1) as acctno FROM  (select  oldacctno as acctno from (select acctno from  dcl.manual_sbdisc_ledger) a , (select oldacctno    ,newacctno  from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b  where a.acctno = b.newacctno)  a  WHERE  ACCTNO=DP.ACCTNO ) WHERE man_ed = 'E' and SCHEME_D='DS'", "GenList(CDS)", "History", 5000)
            ' The nominee number stored is oldnomno from the mapping row. The nominee table only
            ' supplies the rows that show nominees exist for the new account.
            Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMNO) FROM (select  oldacctno as acctno,oldnomno as nomno from (select acctno from  dcl.manual_sbdisc_nomineeinfo) a , (select oldacctno ,newacctno, oldnomno from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b  where a.acctno = b.newacctno)  a WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='DS'", "GenList(CDS)", "Nom_no", 5000)
            ' The count is of joined rows, one per nominee row of the new account, so two nominee
            ' rows give 2; with none, COUNT gives 0 here because there is no GROUP BY.
            Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMNO) FROM (select  oldacctno as acctno,oldnomno as nomno from (select acctno from  dcl.manual_sbdisc_nomineeinfo) a , (select oldacctno ,newacctno, oldnomno from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b  where a.acctno = b.newacctno)  a WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='DS'", "GenList(CDS)", "Nom_Count", 5000)
            ' Minor_D is 1 when a guardian row exists for the mapped account, and NULL otherwise.
            Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D =(SELECT 1 FROM (select  oldacctno as acctno from (select acctno from  dcl.manual_sbdisc_gaurdianinfo ) a , (select oldacctno ,newacctno from dcl.manual_sbdisc_oldacctno_newacctno where scheme ='DS' ) b  where a.acctno = b.newacctno)  a WHERE  ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='DS'", "GenList(CDS)", "Minor", 5000)
            ' N87 mirrors N92, using the manual_nss87 tables and scheme code N87 in the shared
            ' tables.
            Churn.ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT rtrim(ltrim(name)) FROM DCL.manual_nss87_customer WHERE ACCTNO=DP.ACCTNO and custid=1) WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "Name", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(ADDR)) FROM DCL.manual_nss87_customer WHERE ACCTNO=DP.ACCTNO and custid=1) WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "Address", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM DCL.manual_nss87_CUSTOMER WHERE ACCTNO=DP.ACCTNO and custid=1) WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "Pin", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(TRANSDATE) FROM DCL.manual_nss87_ledger WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "DLT", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMNO) FROM DCL.manual_nss87_NOMINEEINFO WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "Nomn.Regn.", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMNO) FROM DCL.manual_nss87_NOMINEEINFO WHERE ACCTNO=DP.ACCTNO GROUP BY ACCTNO) WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "Nomn.Count", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D=(SELECT CASE ACTTYPE WHEN 'JA' THEN 'JA' WHEN 'JB' THEN 'JB' ELSE 'S'  END FROM DCL.manual_nss87_INDEXREG WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "Mode of Operation", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='N87' AND MODE_D='S'", "GenList(N87)", "Account Holders(1)")
            Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'E' and SCHEME_D='N87' AND MODE_D<>'S'", "GenList(N87)", "Account Holders(2)")
            Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE man_ed = 'E' and SCHEME_D='N87' AND MODE_D<>'S' AND ACCTNO IN (select distinct acctno from dcl.comnindx where SCHEME='N87' and len(rtrim(name3))>1)", "GenList(N87)", "Account Holders(3)", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM DCL.manual_nss87_LEDGER WHERE ACCTNO=DP.ACCTNO AND transdate >'03/31/2010') WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "History", 5000)
            ' Here post is named explicitly for the branch table and for DP, and the next steps do
            ' the same for the agent and UIDAI tables.
            Churn.ExecQry("UPDATE post.dbo.DP SET BO_D=(SELECT BRANCH_NAME FROM post.DCL.BO_DETAILS WHERE SCHEME='N87' AND ACCTNO=post.dbo.DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "BO Details", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT top 1 AGENTCODE from post.dcl.accountopen_through_agent where SCHEME='N87' AND acctno=post.dbo.dp.acctno and agentcode in (select distinct authority_no from post.dcl.nsc_agents) order by transdate) where man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "Agents", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT BALANCE FROM DCL.manual_nss87_LEDGER WHERE ACCTNO=DP.ACCTNO AND SEQNO IN (SELECT MAX(SEQNO) FROM DCL.manual_nss87_LEDGER WHERE ACCTNO=DP.ACCTNO AND TRANSDATE IN (SELECT MAX(TRANSDATE) FROM DCL.manual_nss87_LEDGER WHERE ACCTNO=DP.ACCTNO))) WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "Balance", 10000)
            Churn.ExecQry("UPDATE post.dbo.DP SET JC_D=(SELECT UIDNO FROM post.DCL.UIDAI WHERE ACCTNO= post.dbo.DP.ACCTNO AND SCHEME='N87' AND POCODE=" & poCode & " ) WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "UIDAI", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT 1 FROM DCL.manual_nss87_customer WHERE Acctno=DP.Acctno AND minor='Y') WHERE man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "Minors", 5000)
            Churn.StopTrace()
        End If
        ' The NS9 steps run only when tnscix equals 1. They start with the same keydate alignment
        ' as KVP and NSC, here on nscix_gardfile, and then follow the NS8 sequence on the nscix
        ' tables.
        If tnscix = 1 Then
            Churn.ExecQry("update  dcl.nscix_gardfile set keydate = b.bitransdate from dcl.NSCix_gardfile a inner join (select prefix,suffix,bitransdate  from (select  slno as bislno,transdate as bitransdate from dcl.nscix_binder  )  a inner join (select prefix,suffix,slno as gaslno,keydate as gatransdate from dcl.nscix_gardfile where total_amt is null) b  on a.bislno  = b.gaslno where bitransdate <> gatransdate ) b on a.prefix = b.prefix and a.suffix = b.suffix", "", "", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET Name_D=(SELECT NAME1 FROM dcl.nscix_BINDER WHERE SLNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "Name", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET OpenDt_D=(SELECT top 1 keydate FROM dcl.nscix_gardfile WHERE SLNO=DP.ACCTNO and (remarks like'PURCHASED%' or remarks like 'UNPLEDGED%' or remarks like 'Original%' or remarks like 'PLEDGED%' or remarks like 'DUPLICATE%')) WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "OpenDate", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET Addrs_D=(SELECT rtrim(ltrim(Addr1))  FROM dcl.nscix_addrbook WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "Address", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET Pin_D=(SELECT PINCODE FROM dcl.nscix_addrbook  WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(NS9)", "Pin", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=(SELECT DISTINCT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='NS9' AND STATUS='R') WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "Nomn.Regn.", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=(SELECT COUNT(NOMINEENO) FROM DCL.NOMINEEINFO WHERE ACCTNO=DP.ACCTNO AND SCHEME='NS9' AND STATUS='R' GROUP BY ACCTNO) WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "Nomn.Count", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET ACTYPE_D=(SELECT top 1 NSCTYPE FROM dcl.nscix_BINDER WHERE slno=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "Account Type", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D=actype_d WHERE man_ed = 'E' and SCHEME_D='NS9' ", "GenList(nscix)", "Mode of Operation")
            Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='NS9' AND MODE_D='S'", "GenList(NSC)", "Account Holders(1)")
            Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=2 WHERE man_ed = 'E' and SCHEME_D='NS9' AND MODE_D<>'S'", "GenList(NSC)", "Account Holders(2)")
            Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=3 WHERE man_ed = 'E' and SCHEME_D='NS9' AND MODE_D<>'S' AND ACCTNO IN (select distinct acctno from dcl.comnindx where SCHEME='NS9' and len(rtrim(name3))>1 and acctno in(select Acctno FROM DP WHERE SCHEME_D='NS9'))", "GenList(nscix)", "Account Holders(3)", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET AgentID_D=(SELECT TOP 1 AGENTCODE from dcl.accountopen_through_agent WHERE SCHEME='NS9' AND acctno=dp.acctno and agentcode in (select distinct authority_no from dcl.nsc_agents) order by transdate) where man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "Agents", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "DLT")
            Churn.ExecQry("UPDATE post.dbo.DP SET Pledge_D=(SELECT 1 FROM DCL.nscix_GARDFILE WHERE REMARKS='PLEDGED' AND SLNO=DP.ACCTNO AND RTRIM(PREFIX) collate database_default +RTRIM(CAST(SUFFIX AS VARCHAR)) collate database_default =DP.CC_D collate database_default ) WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "Pledge", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT TOP 1 DENOM FROM DCL.nscix_GARDFILE WHERE SLNO=DP.ACCTNO AND RTRIM(PREFIX) collate database_default +RTRIM(CAST(SUFFIX AS VARCHAR)) collate database_default =DP.CC_D  collate database_default ) WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "Balance", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET JC_D=(SELECT UIDNO FROM DCL.UIDAI WHERE ACCTNO=DP.ACCTNO AND SCHEME='NS9' AND POCODE=" & poCode & " ) WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "UIDAI", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=(SELECT TOP 1 1 FROM DCL.nscix_binder WHERE slno=DP.Acctno AND minor='Y') WHERE man_ed = 'E' and SCHEME_D='NS9'", "GenList(nscix)", "Minors", 5000)
            ' NS9 gets its signature flag inside this block, from scans recorded under scheme 'NSC
            ' IX'; the general signature pass below has no NS9 step.
            Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'NSC IX' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='NS9'", "GenList(NSC IX)", "Sign.count", 5000)
        End If
        Churn.StopTrace()
        ' The SSA steps run only when tssa equals 1. They follow the PPF pattern: one holder, a
        ' ledger count without cutoff, the newest ibbdate with an open-date fallback, and the
        ' balance on the highest TRANSNO within the latest lotDATE.
        If tssa = 1 Then
            Churn.ExecQry("UPDATE post.dbo.DP SET MODE_D='S' WHERE man_ed = 'E' and SCHEME_D='SSA'", "GenList(SSA)", "Mode of Operation(S)")
            Churn.ExecQry("UPDATE post.dbo.DP SET Hold_D=1 WHERE man_ed = 'E' and SCHEME_D='SSA'", "GenList(SSA)", "Account Holders")
            Churn.ExecQry("UPDATE post.dbo.DP SET Hist_D=(SELECT COUNT(ACCTNO) FROM post.dcl.ssa_LEDGER WHERE ACCTNO=DP.ACCTNO) WHERE man_ed = 'E' and SCHEME_D='SSA'", "GenList(SSA)", "History", 5000)
            Churn.ExecQry("UPDATE post.dbo.DP SET  BO_D = b.branch_name from DP a inner join (select SCHEME, acctno,branch_name  from post.dcl.bo_details  where scheme = 'SSA') B ON A.Acctno = B.acctno AND A.Scheme_D collate database_default = B.SCHEME collate database_default and man_ed = 'E' ", "GenList(SSA)", "BO Details")
            Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=(SELECT max(ibbdate) FROM post.dcl.ssa_LEDGER where acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='SSA'", "GenList(SSA)", "DLT", 1000)
            Churn.ExecQry("UPDATE post.dbo.DP SET DLT_D=OPENDT_D WHERE man_ed = 'E' and SCHEME_D='SSA' AND DLT_D IS NULL", "GenList(PPF)", "DLT / OpenDate")
            Churn.ExecQry("UPDATE post.dbo.DP SET Balance_D=(SELECT BALANCE FROM post.DCL.SSA_LEDGER WHERE ACCTNO=DP.ACCTNO AND TRANSNO IN (SELECT MAX(TRANSNO) FROM post.DCL.ssa_LEDGER WHERE ACCTNO=DP.ACCTNO AND lotDATE IN (SELECT MAX(lotDATE) FROM post.DCL.ssa_LEDGER WHERE ACCTNO=DP.ACCTNO))) WHERE man_ed = 'E' and SCHEME_D='SSA'", "GenList(SSA)", "Balance", 10000)
            ' Every SSA row is flagged as a minor, so the cleanup at the end clears the nominee
            ' fields of all SSA rows.
            Churn.ExecQry("UPDATE post.dbo.DP SET Minor_D=1 WHERE man_ed = 'E' and SCHEME_D='SSA' ", "GenList(SSA)", "Minors")
            Churn.StopTrace()
        End If
        ' Signature pass: COUNT(DISTINCT acctno) limited to one account number can only be 0 or 1,
        ' and COUNT never yields NULL, so every selected row gets a 0 or 1 flag. Scan records are
        ' read from scan_record_table in the sign database, by scheme code.
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'RD' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='RD'", "GenList(RD)", "Sign.count", 5000)
        ' SB and SDS rows both look up scans under SB.
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'SB' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D in ('SB','SDS')", "GenList(SB)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'SCS' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='SCS'", "GenList(SCS)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'TD' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='TD'", "GenList(TD)", "Sign.count", 5000)
        ' N92 scans are recorded under NSS, and NS8 scans under NSC, matching the codes used in
        ' the shared tables above.
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'NSS' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='N92'", "GenList(N92)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'NSC' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='NS8'", "GenList(NSC)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'PPF' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='PPF'", "GenList(PPF)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'MIS' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='MIS'", "GenList(MIS)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'KVP' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='KVP'", "GenList(KVP)", "Sign.count", 5000)
        ' KVN rows look up scans under KVP.
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'KVP' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='KVN'", "GenList(KVP)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'N87' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='N87'", "GenList(N87)", "Sign.count", 5000)
        ' From here to the end of the pass, only DS and SSA have other columns filled earlier in
        ' this method; for the remaining codes this flag is the only column written.
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'C1' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='C1'", "GenList(C1)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'C2' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='C2'", "GenList(C2)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'C3' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='C3'", "GenList(C3)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'C4' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='C4'", "GenList(C4)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'C5' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='C5'", "GenList(C5)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'C6' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='C6'", "GenList(C6)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'C7' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='C7'", "GenList(C7)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'C8' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='C8'", "GenList(C8)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'CC' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='CC'", "GenList(CC)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'DD' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='DD'", "GenList(CC)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'DE' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='DE'", "GenList(CC)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'DS' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='DS'", "GenList(CC)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'IP' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='IP'", "GenList(IP)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'MS' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='MS'", "GenList(MS)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'N1' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='N1'", "GenList(N1)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'N2' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='N2'", "GenList(N2)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'N3' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='N3'", "GenList(N3)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'ND' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='ND'", "GenList(ND)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'NS' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='NS'", "GenList(NS)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'S1' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='S1'", "GenList(S1)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'S2' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='S2'", "GenList(S2)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'SC' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='SC'", "GenList(SC)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'T1' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='T1'", "GenList(T1)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'T2' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='T2'", "GenList(T2)", "Sign.count", 5000)
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'T3' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='T3'", "GenList(T3)", "Sign.count", 5000)
        ' SSA scans are counted even when tssa is not 1, so sign_D is set for SSA rows on every
        ' run.
        Churn.ExecQry("UPDATE post.dbo.DP SET sign_D=(SELECT COUNT(distinct(acctno)) FROM sign.dcl.scan_record_table  where  scheme = 'SSA' AND acctno=dp.acctno) where man_ed = 'E' and SCHEME_D='SSA'", "GenList(RD)", "Sign.count", 5000)

        Churn.StopTrace()
        ' These cleanup statements have no man_ed filter and touch every DP row. A NULL man_type
        ' becomes an empty string.
        Churn.ExecQry("UPDATE post.dbo.DP SET man_type ='' where man_type is null", "GenList(All)", "Man_type.", 0)
        ' Runs last, so it sees every Minor_D and NomNo_D written above: accounts flagged as
        ' minors lose their nominee number here and their nominee count in the next step.
        Churn.ExecQry("UPDATE post.dbo.DP SET NomNo_D=null where minor_d=1 and NomNo_D is not null", "GenList(All)", "Minor Nomn.", 0)
        Churn.ExecQry("UPDATE post.dbo.DP SET NomCnt_D=null where minor_d=1 and Nomcnt_D is not null", "GenList(N92)", "Minor Nomn.Count", 0)
        pgWheel.CloseWaitScreen()

    End Sub

End Class
