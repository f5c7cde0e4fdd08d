' Reconciles account records in the dp table against those in the iy table and records the results
' in two places: sections of one CSV report, and rows in post.dbo.Migration_Summary and
' post.dbo.Migration_Disc. Each row in both tables is flagged as electronic ('E') or manual ('M')
' through man_ed and Man_El. CompareRecon runs straight through without branching. It seeds
' summary rows for four M_type values, fills their count, amount and sign figures from grouped
' selects, then runs a long series of field-by-field mismatch checks. For most checks it builds
' the select twice: once with long remark labels and ORDER BY for the CSV, written through GetDr
' and the writer, and once with one-letter E/M codes, wrapped in an insert tagged with a two-digit
' rule number. The strings q and q1 are reused throughout, so each assignment replaces the query
' text of the step before.
Imports System.IO

Partial Public Class ReconciliationForm
    Inherits Form

    ''' <summary>
    ''' Every step runs in a fixed order through the helpers GetDr, which returns a SqlDataReader,
    ''' and ExecQry, which is handed the statement text. The seed inserts must come before the
    ''' updates that fill them, because those updates join on existing rows and never insert. Each
    ''' run inserts a fresh set of seed rows, so unless the table refuses them, a second run leaves
    ''' duplicate scheme rows per M_type, and the join-based updates then write the same figures
    ''' into every duplicate.
    ''' </summary>
    Private Sub CompareRecon()
        ' The wait cursor is set before the first query, so the form shows as busy for the whole
        ' run, which issues dozens of statements.
        Me.Cursor = Cursors.WaitCursor
        ' q holds each select or update text in turn; q1 holds the statements that embed the
        ' current q as a derived table.
        Dim q, q1 As String
        ' One writer instance serves every section, and each call passes the same file name. All
        ' sections land in one report, in the order the calls appear in this method.
        Dim ws As New pelvaTec.Writer
        Dim rdr As SqlClient.SqlDataReader
        ' The report name is fixed here. Every WriteCSV and insertCom call below uses this
        ' variable, so renaming the report only needs this line.
        Dim Recon_file_name As String = "DMCC_Recon_2_9_09012015.csv"

        '*************************************************************************
        '********************* Initialization - Control Table ********************
        '*************************************************************************
        q = "insert into post.dbo.migration_summary (M_type,scheme) values (1,'SB'),(1,'KVP'),(1,'KVN'),(1,'NS8'),(1,'NS9'),(1,'PPF'),(1,'RD'),(1,'MIS'),(1,'N92'),(1,'TD'),(1,'SCS'),(1,'PPL'),(1,'RDL'),(1,'N87'),(1,'MUI'),(1,'SUI'),"
        ' M_type 1 is the electronic whole-table summary. The values list names every scheme code
        ' that can receive figures. A scheme returned by the selects below but not listed here
        ' finds no row to update, so its totals appear in the CSV but are never stored. RDL, PPL,
        ' MUI, SUI and TUI are codes the selects build themselves rather than read from scheme_d.
        q += " (1,'C1'),(1,'C2'),(1,'C3'),(1,'C4'),(1,'C5'),(1,'C6'),(1,'C7'),(1,'C8'),(1,'CC'),(1,'DD'),(1,'DE'),(1,'DS'),(1,'FD'),(1,'IP'),(1,'MS'),(1,'N1'),(1,'N2'),(1,'N3'),(1,'ND'),(1,'NS'),(1,'S1'),(1,'S2'),(1,'SC'),(1,'SDS')"
        q += " ,(1,'T1'),(1,'T2'),(1,'T3'),(1,'TUI'),(1,'SSA')"
        Call ExecQry(q, "Init", "1", 0)

        '*************************************************************************
        '****************** Migration Summary Finacle Electronic *****************
        '*************************************************************************

        q = "select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou from   dp where man_ed = 'E' group by scheme_d union select 'RDL',count(dp.acctno),isnull(sum(unpdint_d),0),sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou from dp where man_ed = 'E'  and linkac_d is not null and scheme_d='rd' union select 'PPL', count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when "
        ' The first branch groups electronic dp rows by scheme_d and returns the account count,
        ' the sum of balance_d, and how many accounts have sign_d above zero; sign_d values 2, 0
        ' and 1 give a sign count of 2. The later branches have no GROUP BY, so each returns
        ' exactly one row even when nothing matches: count(dp.acctno) gives 0 and isnull turns the
        ' null sum into 0. Their sign expression yields 0 in both arms, so the derived rows always
        ' carry a zero sign count.
        q += "  sign_d > 0 then 0 else 0 end) as sp_Sign_cou from dp where man_ed = 'E'  and linkac_d is not null  and scheme_d='ppf' union  select 'MUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou  from dp where man_ed = 'E'  and (unpdint_d > 0 or unpdint_d<0) and  scheme_d = 'MIS'   union  select 'SUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou  from dp where man_ed = 'E'  and "
        ' RDL and PPL count rd and ppf accounts that have a linkac_d value and total their
        ' unpdint_d. MUI, SUI and TUI count MIS, SCS and TD accounts whose unpdint_d is non-zero
        ' and total that interest. The "> 0 or < 0" pair drops both zero and null interest,
        ' because a comparison with null is unknown. UNION removes identical rows, which only
        ' matters if two branches return exactly the same scheme and figures.
        q += "  (unpdint_d > 0 or unpdint_d <0) and scheme_d = 'SCS'  union  select 'TUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end)  as sp_Sign_cou  from dp where man_ed = 'E'  and (unpdint_d > 0  or  unpdint_d <0) and   scheme_d = 'TD'   "

        ' Only the select is executed here. The same text is embedded in the update below, so one
        ' edit to q changes both the CSV section and the stored figures; they stay consistent only
        ' while both use this one string.
        rdr = GetDr(q)

        ' FileMode.Create is passed only by this call, and every later section passes
        ' FileMode.Append. This write must therefore stay first, so that the later Append calls
        ' build on the file it starts.
        ws.WriteCSV(rdr, FileMode.Create, "Summary - Sanchay Post", Recon_file_name)

        ' The select is wrapped in parentheses as derived table b and joined to the seed rows on
        ' scheme and M_type 1. Only rows that already exist and whose scheme appears in b are
        ' changed. A seeded scheme with no electronic dp rows keeps the values it had after the
        ' seed insert, which set only M_type and scheme.
        q1 = " update Migration_Summary set sp_count = b.sp_count, sp_amount = b.sp_balance , sp_sign = b.sp_Sign_cou  from  migration_summary a , "
        q1 += " (" & q & " )"
        q1 += " b where a.scheme = b.scheme and a.m_type = '1'"
        Call ExecQry(q1, "ImportSummary", "1PA", 0)

        ' Same shape on the iy side for Man_El 'E': rows are grouped by scheme_i, with count(sp)
        ' (which skips null sp values), the sum of balance_i and the count of sign_i above zero.
        ' There are no RDL or PPL branches here, so any iy rows whose scheme_i already carries one
        ' of those codes are counted by the grouped branch. The MUI, SUI and TUI branches mirror
        ' the dp ones on unpdint_i.
        q = "select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign from IY  where Man_El='E' group by scheme_i union  select 'MUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou   from iy where Man_El='E'  and "
        q += " (unpdint_i > 0  or unpdint_i <0) and scheme_i = 'MIS'  UNION  select 'SUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou from iy where Man_El='E'  and (unpdint_i > 0 or unpdint_i < 0) and scheme_i = 'SCS' "
        q += " UNION  select 'TUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou from iy where Man_El='E'  and (unpdint_i > 0 or unpdint_i < 0) and scheme_i = 'TD'"

        rdr = GetDr(q)

        ' Appended right after the dp section, so the two electronic summaries sit next to each
        ' other in the report.
        ws.WriteCSV(rdr, FileMode.Append, "Summary - Finacle data (Post)", Recon_file_name)

        ' Fills the iy_ columns of the same M_type 1 rows whose sp_ columns the dp update filled.
        ' Each seeded scheme thus ends up with both sides' count, amount and sign count in one
        ' row. Here the sign column is aliased count_sign instead of sp_Sign_cou.
        q1 = "  update Migration_Summary set iy_count = b.count_electronic, iy_amount = b.balance_electronic , iy_sign = b.count_sign  from  migration_summary a , "
        q1 += " ( " & q & " )"
        q1 += "   b where a.scheme = b.scheme and a.m_type = '1'"
        Call ExecQry(q1, "ImportSummary", "1PB", 0)

        '*************************************************************************
        '********* Migration Summary BOwise - Only for Sanchay Post ********** 
        '*************************************************************************

        Call ExecQry("insert into  dbo.migration_summary (M_type,scheme) values (2,'SB'),(2,'SDS'),(2,'RD'),(2,'TD'),(2,'SSA')", "Init", "1", 0)

        ' M_type 2 is seeded just above with only SB, SDS, RD, TD and SSA, so grouped results for
        ' any other scheme appear in the CSV but have no row to update. This dp query keeps only
        ' rows with a non-null bo_d and has none of the derived RDL, PPL, MUI, SUI or TUI
        ' branches.
        rdr = GetDr("select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou  from dp where man_ed = 'E'  and bo_d is not null group by scheme_d ")

        ' The update writes the select text out again instead of reusing a variable. Any change to
        ' the filter or the aggregates must be made in both places, or the CSV and the stored
        ' M_type 2 figures will differ.
        q = "update Migration_Summary set sp_count = b.sp_count, sp_amount = b.sp_balance , sp_sign = b.sp_Sign_cou   from   migration_summary  a , (select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou  from dp where man_ed = 'E' and bo_d is not null group by scheme_d ) b where a.scheme = b.scheme and a.M_Type = '2'"
        Call ExecQry(q, "ImportSummary", "2PA", 0)

        ' The reader opened above is written only after the update has run. The update changes
        ' Migration_Summary, not dp, so the rows the reader returns are unaffected by it.
        ws.WriteCSV(rdr, FileMode.Append, "BOwise Summary - Sanchay Post", Recon_file_name)

        ' bo_i <> '' keeps rows with a non-empty bo_i, and a null bo_i fails it too because
        ' comparing null gives unknown. The dp side only excludes nulls, so an empty-string bo_d
        ' would still be counted there. ORDER BY is allowed because this query runs on its own and
        ' is never wrapped.
        rdr = GetDr("select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign  from iy where bo_i <> '' and Man_El='E' group by scheme_i order by scheme_i")

        ws.WriteCSV(rdr, FileMode.Append, "BOwise Summary - Finacle data (Post)", Recon_file_name)

        ' Same join pattern as the dp update, filling iy_count, iy_amount and iy_sign for M_type
        ' 2. Its inner select leaves out the reader query's ORDER BY, since SQL Server rejects
        ' ORDER BY in a derived table without TOP.
        q = "update Migration_Summary set iy_count = b.count_electronic, iy_amount = b.Balance_Electronic  , iy_sign = b.count_sign   from  migration_summary a , (select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign  from iy where bo_i <> '' and Man_El='E' group by scheme_i ) b where a.scheme = b.scheme and a.M_Type = '2'"
        Call ExecQry(q, "ImportSummary", "2PB", 0)

        '*************************************************************************
        '****************** Migration Summary MDE *****************
        '*************************************************************************
        q = "insert into post.dbo.migration_summary (M_type,scheme) values (3,'SB'),(3,'KVP'),(3,'KVN'),(3,'NS8'),(3,'NS9'),(3,'PPF'),(3,'RD'),(3,'MIS'),(3,'N92'),(3,'TD'),(3,'SCS'),(3,'PPL'),(3,'RDL'),(3,'N87'),(3,'MUI'),(3,'SUI'),"
        ' M_type 3 is the manual summary. Its seed list stops at T3 and has no TUI or SSA row. The
        ' TUI figures built by the manual dp and iy queries below therefore reach the CSV, but the
        ' updates find no M_type 3 row to fill for them.
        q += " (3,'C1'),(3,'C2'),(3,'C3'),(3,'C4'),(3,'C5'),(3,'C6'),(3,'C7'),(3,'C8'),(3,'CC'),(3,'DD'),(3,'DE'),(3,'DS'),(3,'FD'),(3,'IP'),(3,'MS'),(3,'N1'),(3,'N2'),(3,'N3'),(3,'ND'),(3,'NS'),(3,'S1'),(3,'S2'),(3,'SC'),(3,'SDS')"
        q += " ,(3,'T1'),(3,'T2'),(3,'T3')"
        Call ExecQry(q, "Init", "3", 0)

        ' Identical to the electronic dp summary except that every branch filters on man_ed = 'M'.
        ' The derived RDL, PPL, MUI, SUI and TUI rows are built the same way, each returning one
        ' row even when no manual account qualifies.
        q = "select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou from dp where man_ed = 'M'  group by scheme_d union select 'RDL',count(dp.acctno),isnull(sum(unpdint_d),0),sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou from dp where man_ed = 'M'   and linkac_d is not null and scheme_d='rd' union select 'PPL', count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou from dp where man_ed = 'M'   and linkac_d is not null  and scheme_d='ppf' union  select 'MUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou  from dp where man_ed = 'M'   and (unpdint_d > 0 or unpdint_d < 0) and "
        q += " scheme_d = 'MIS'   union  select 'SUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou  from dp where man_ed = 'M'   and (unpdint_d > 0 or unpdint_d < 0) and scheme_d = 'SCS' "
        q += " union  select 'TUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou  from dp where man_ed = 'M'   and (unpdint_d > 0 or unpdint_d < 0) and scheme_d = 'TD'"

        rdr = GetDr(q)

        ' Appended after all the electronic sections, so the manual summaries follow every
        ' electronic one in the report.
        ws.WriteCSV(rdr, FileMode.Append, "Summary - MDE", Recon_file_name)

        q1 = " update Migration_Summary set sp_count = b.sp_count, sp_amount = b.sp_balance , sp_sign = b.sp_Sign_cou  from  migration_summary a , "
        q1 += " (" & q & " )"
        q1 += " b where a.scheme = b.scheme and a.m_type = '3'"
        ' Stores the manual dp figures against M_type 3 rows, using the same derived-table join as
        ' the M_type 1 update. Rows for schemes the select does not return keep their seeded
        ' values.
        Call ExecQry(q1, "ImportSummary", "1MA", 0)

        ' Manual counterpart of the electronic iy query: Man_El = 'M' in every branch, with the
        ' same MUI, SUI and TUI branches over non-zero unpdint_i.
        q = "select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign from IY  where Man_El='M' group by scheme_i union  select 'MUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou   from iy where Man_El='M'  and "
        q += " (unpdint_i > 0 or unpdint_i < 0) and scheme_i = 'MIS'  UNION  select 'SUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou from iy where Man_El='M'  and (unpdint_i > 0 or unpdint_i <0) and scheme_i = 'SCS' "
        q += "  UNION  select 'TUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou from iy where Man_El='M'  and (unpdint_i > 0 or unpdint_i <0) and scheme_i = 'TD'"

        rdr = GetDr(q)

        ws.WriteCSV(rdr, FileMode.Append, "Summary - Finacle data (MDE)", Recon_file_name)

        q1 = "  update Migration_Summary set iy_count = b.count_electronic, iy_amount = b.balance_electronic , iy_sign = b.count_sign  from  migration_summary a , "
        q1 += " ( " & q & " )"
        q1 += "   b where a.scheme = b.scheme and a.m_type = '3'"
        ' Completes the M_type 3 rows with iy figures. After this, the manual summary has both
        ' sides filled for every seeded scheme that both queries return.
        Call ExecQry(q1, "ImportSummary", "1MB", 0)

        '*************************************************************************
        '********* Migration Summary BOwise - MDE ********** 
        '*************************************************************************

        Call ExecQry("insert into  dbo.migration_summary (M_type,scheme) values (4,'SB'),(4,'RD'),(4,'TD'),(4,'SSA')", "Init", "4", 0)

        ' M_type 4, seeded just above, is the manual bo-restricted summary with SB, RD, TD and SSA
        ' only. Unlike M_type 2 it has no SDS row, so manual SDS figures from this query reach the
        ' CSV but are not stored.
        rdr = GetDr("select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou  from dp where man_ed = 'M'   and bo_d is not null group by scheme_d ")

        ' As with M_type 2, the select is written out again inside the update instead of reusing a
        ' variable, so both copies must be edited together.
        q = "update Migration_Summary set sp_count = b.sp_count, sp_amount = b.sp_balance , sp_sign = b.sp_Sign_cou   from   migration_summary  a , (select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou  from dp where man_ed = 'M'  and bo_d is not null group by scheme_d ) b where a.scheme = b.scheme and a.M_Type = '4'"
        Call ExecQry(q, "ImportSummary", "2MA", 0)

        ws.WriteCSV(rdr, FileMode.Append, "BOwise Summary - MDE", Recon_file_name)

        ' Manual iy rows with a non-empty bo_i, grouped and ordered by scheme_i. The ORDER BY
        ' affects only the CSV, since the update below repeats the select without it.
        rdr = GetDr("select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign  from iy where bo_i <> '' and Man_El='M' group by scheme_i order by scheme_i")

        ws.WriteCSV(rdr, FileMode.Append, "BOwise Summary - Finacle data (MDE)", Recon_file_name)

        q = "update Migration_Summary set iy_count = b.count_electronic, iy_amount = b.Balance_Electronic  , iy_sign = b.count_sign   from  migration_summary a , (select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign  from iy where bo_i <> '' and Man_El='M' group by scheme_i ) b where a.scheme = b.scheme and a.M_Type = '4'"
        ' Last summary step; from here on the method compares individual accounts instead of
        ' totals.
        Call ExecQry(q, "ImportSummary", "2MB", 0)

        '*************************************************************************
        '****************** Sanchay Post / MDE - Finacle Data *****************
        '*************************************************************************
        '*** Differences in Accounts ************************
        q = "select scheme_i,sp,'Sanchaypost' as remarks from (select scheme_i,sp  from iy where Man_El =  'E' and  scheme_i not in ('RDL','PPL') except select scheme_d,spd from dp where man_ed = 'E') a"
        q += " union select scheme_i,sp,'MDE' as remarks from (select scheme_i,sp  from iy where Man_El =  'M' and  scheme_i not in ('RDL','PPL') except select scheme_d,spd from dp where man_ed = 'M') a"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "Accounts exist in Finacle Data  but not in Sanchay Post / MDE ", Recon_file_name)

        ' The stored copy converts sp to varchar(20) and uses the one-letter remark, so the three
        ' columns line up with Scheme, acctno and ele_man in the insert list.
        q = " select scheme_i, convert(varchar(20),sp) as sp, remarks from (select scheme_i,sp,'E' as remarks from (select scheme_i,sp  from iy where Man_El =  'E' and  scheme_i not in ('RDL','PPL') except select scheme_d,spd from dp where man_ed = 'E') a"
        q += " union select scheme_i,sp,'M' as remarks from (select scheme_i,sp  from iy where Man_El =  'M' and  scheme_i not in ('RDL','PPL') except select scheme_d,spd from dp where man_ed = 'M') a) a"
        ' The rule number is prepended with "select '01' as r_rule, *", so the inner select's
        ' column order must match the insert column list exactly. Adding, removing or reordering a
        ' column in q shifts values into the wrong Migration_Disc columns. The same holds for
        ' every insert below.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,ele_man) select '01' as r_rule,* from (" & q & ") a"
        Call ExecQry(q1, "ImportDisc", "1", 0)

        ' Rule 02 is the reverse set difference: dp pairs (scheme_d, spd) with no matching iy pair
        ' under the same flag. Unlike rule 01, no scheme is excluded on this side. The comparison
        ' uses spd, not the acctno-plus-cc_d key used by the field checks below.
        q = "select scheme_d,spd,'Sanchaypost' as remarks from (select scheme_d,spd  from dp where Man_Ed =  'E'  except select scheme_i,sp from iy where Man_El = 'E') a"
        q += " union select scheme_d,spd,'MDE' as remarks from (select scheme_d,spd  from dp where Man_Ed =  'M'  except select scheme_i,sp from iy where Man_El = 'M') a"
        rdr = GetDr(q)
        ' q is overwritten only after GetDr has run the labelled query. The reader keeps the
        ' results of that query, while q now holds the stored copy for rule 02.
        q = "select scheme_d, convert(varchar(20),spd) as spd, remarks from (select scheme_d,spd,'E' as remarks from (select scheme_d,spd  from dp where Man_Ed =  'E'  except select scheme_i,sp from iy where Man_El = 'E') a"
        q += " union select scheme_d,spd,'M' as remarks from (select scheme_d,spd  from dp where Man_Ed =  'M'  except select scheme_i,sp from iy where Man_El = 'M') a) a"
        ws.WriteCSV(rdr, FileMode.Append, "Accounts exist in Sanchay Post / MDE but  not in Finacle Data ", Recon_file_name)

        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,ele_man) select '02' as r_rule,* from (" & q & ") a"
        Call ExecQry(q1, "ImportDisc", "2", 0)

        '*** Differences in Balances ************************
        q = "select  scheme,acctno,sp_balance,Fin_balance,remarks from (select scheme_d as Scheme,sp as AcctNo,balance_d as SP_Balance,Balance_i as Fin_Balance, 'Sanchaypost' as remarks from (select scheme_d ,acctno,cc_d  ,balance_d  from dp where man_ed = 'E' ) a,"
        q += " (select scheme_i,sp ,balance_i from iy where man_el = 'E') b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and balance_d<>balance_i union "
        q += " select scheme_d as Scheme,sp as AcctNo,balance_d as SP_Balance,Balance_i as Fin_Balance, 'MDE' as remarks from (select scheme_d ,acctno,cc_d  ,balance_d  from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i,sp ,balance_i from iy where man_el = 'M') b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and balance_d<>balance_i ) a"
        rdr = GetDr(q)
        ' insertCom receives a heading text for the group of difference sections that follows. It
        ' is called only here, just before the first field-level section.
        ws.insertCom("Differences to be reconciled between Sanchay Post / MDE & Finacle Electronic Data", Recon_file_name)
        ws.WriteCSV(rdr, FileMode.Append, "Balances", Recon_file_name)

        q = "select  scheme,acctno,sp_balance,Fin_balance,remarks from (select scheme_d as Scheme,sp as AcctNo,balance_d as SP_Balance,Balance_i as Fin_Balance, 'E' as remarks from (select scheme_d ,acctno,cc_d  ,balance_d  from dp where man_ed = 'E' ) a,"
        q += " (select scheme_i,sp ,balance_i from iy where man_el = 'E') b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and balance_d<>balance_i union "
        q += " select scheme_d as Scheme,sp as AcctNo,balance_d as SP_Balance,Balance_i as Fin_Balance, 'M' as remarks from (select scheme_d ,acctno,cc_d  ,balance_d  from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i,sp ,balance_i from iy where man_el = 'M') b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and balance_d<>balance_i ) a"
        ' For rule 03 the inner columns map by position: scheme to Scheme, acctno to acctno, the
        ' dp balance to SP_Diff1, the iy balance to IY_Diff1 and the E/M code to ele_man.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man ) select '03' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "3", 0)

        '*** Differences in Signature ************************
        q = "select scheme,acctno,sp_sign,fin_sign,remarks from  (select scheme_d as Scheme,sp as AcctNo,sign_d  as SP_Sign,sign_i as Fin_Sign, 'Sanchaypost' as remarks from "
        q += " (select scheme_d,acctno,cc_d,sign_d from DP where man_ed ='E') b ,(select scheme_i,sp ,   (case when sign_i > 0 then 1 else 0 end) as sign_i from IY where man_el = 'E') a   where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and sign_d<>sign_i union "
        q += "  select scheme_d as Scheme,sp as AcctNo,sign_d  as SP_Sign,sign_i as Fin_Sign, 'MDE' as remarks from (select scheme_d,acctno,cc_d,sign_d from DP where man_ed ='M') b ,(select scheme_i,sp , "
        q += " (case when sign_i > 0 then 1 else 0 end) as sign_i from IY where man_el = 'M') a   where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and sign_d<>sign_i ) a order by scheme,acctno,remarks "
        rdr = GetDr(q)

        ws.WriteCSV(rdr, FileMode.Append, "Signature", Recon_file_name)

        q = "select scheme,acctno,sp_sign,fin_sign,remarks from  (select scheme_d as Scheme,sp as AcctNo,sign_d  as SP_Sign,sign_i as Fin_Sign, 'E' as remarks from "
        q += "  (select scheme_d,acctno,cc_d,sign_d from DP where man_ed ='E') b ,(select scheme_i,sp ,   (case when sign_i > 0 then 1 else 0 end) as sign_i from IY where man_el = 'E') a   where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and sign_d<>sign_i union "
        q += "  select scheme_d as Scheme,sp as AcctNo,sign_d  as SP_Sign,sign_i as Fin_Sign, 'M' as remarks from (select scheme_d,acctno,cc_d,sign_d from DP where man_ed ='M') b ,(select scheme_i,sp , "
        q += "  (case when sign_i > 0 then 1 else 0 end) as sign_i from IY where man_el = 'M') a   where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and sign_d<>sign_i ) a  "
        ' Rule 04 stores the dp value in SP_Diff1 and the reduced iy value in IY_Diff1.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man ) select '04' as r_rule,* from (" & q & ") a  "
        Call ExecQry(q1, "ImportDisc", "4", 0)

        '*** Differences in UnPaidInt ************************

        q = "select scheme,acctno,sp_opendt,sp_unpaidint,Fin_unpaidint,remarks  from  (select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,unpdint_d as SP_UnpaidInt,unpdint_i as Fin_UnpaidInt,  'Sanchaypost' as remarks from (select scheme_d,acctno,opendt_d,cc_d, unpdint_d from dp where man_ed = 'E' ) a,  "
        q += " (select scheme_i, sp, unpdint_i from iy where man_el = 'E') b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp  and "
        q += "  isnull(unpdint_i,0)<>isnull(unpdint_d,0) and scheme_d in ('SCS','MIS') union  select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,unpdint_d as SP_UnpaidInt,unpdint_i as Fin_UnpaidInt, "
        q += " 'MDE' as remarks from (select scheme_d,acctno,opendt_d,cc_d, unpdint_d from dp where man_ed = 'M' ) a, (select scheme_i, sp, unpdint_i from iy where man_el = 'M') b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp  and  isnull(unpdint_i,0)<>isnull(unpdint_d,0) and scheme_d in ('SCS','MIS')) a"

        rdr = GetDr(q)

        ws.WriteCSV(rdr, FileMode.Append, "Unpaid Interest", Recon_file_name)

        q = " select scheme,acctno,sp_opendt,sp_unpaidint,Fin_unpaidint,remarks  from  (select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,unpdint_d as SP_UnpaidInt,unpdint_i as Fin_UnpaidInt,  'E' as remarks from (select scheme_d,acctno,opendt_d,cc_d, unpdint_d from dp where man_ed = 'E' ) a,  "
        q += "  (select scheme_i, sp, unpdint_i from iy where man_el = 'E') b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp  and "
        q += "  isnull(unpdint_i,0)<>isnull(unpdint_d,0) and scheme_d in ('SCS','MIS') union  select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,unpdint_d as SP_UnpaidInt,unpdint_i as Fin_UnpaidInt, "
        q += " 'M' as remarks from (select scheme_d,acctno,opendt_d,cc_d, unpdint_d from dp where man_ed = 'M' ) a, (select scheme_i, sp, unpdint_i from iy where man_el = 'M') b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp  and  isnull(unpdint_i,0)<>isnull(unpdint_d,0) and scheme_d in ('SCS','MIS')) a"
        ' With six inner columns filling the insert list in order, rule 05 stores the dp open date
        ' in SP_Diff1, the dp unpaid interest in IY_Diff1 and the iy unpaid interest in SP_Diff2.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,SP_Diff2,ele_man ) select '05' as r_rule,* from (" & q & ") a  "
        Call ExecQry(q1, "ImportDisc", "5", 0)

        '*** Differences in OpenDate ************************
        q = "select scheme, acctno,sp_opendt,fin_opendt,remarks from  (select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,opendt_i as Fin_OpenDt,'Sanchaypost' as remarks from "
        q += "   (select scheme_d, acctno,cc_d, opendt_d from dp where man_ed = 'E' ) a,(select scheme_i, sp, opendt_i from iy where man_el = 'E') b where  scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and opendt_d<>OpenDt_i  union "
        q += "    select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,opendt_i as Fin_OpenDt,'MDE' as remarks from  (select scheme_d, acctno,cc_d, opendt_d from dp where man_ed = 'M' ) a,(select scheme_i, sp, opendt_i from iy where man_el = 'M') b where "
        q += "   scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and opendt_d<>OpenDt_i ) a"
        rdr = GetDr(q)

        ws.WriteCSV(rdr, FileMode.Append, "Open Date", Recon_file_name)

        q = "select scheme, acctno,sp_opendt,fin_opendt,remarks from  (select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,opendt_i as Fin_OpenDt,'E' as remarks from "
        q += "   (select scheme_d, acctno,cc_d, opendt_d from dp where man_ed = 'E' ) a,(select scheme_i, sp, opendt_i from iy where man_el = 'E') b where  scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and opendt_d<>OpenDt_i  union "
        q += "     select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,opendt_i as Fin_OpenDt,'M' as remarks from  (select scheme_d, acctno,cc_d, opendt_d from dp where man_ed = 'M' ) a,(select scheme_i, sp, opendt_i from iy where man_el = 'M') b where "
        q += "    scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and opendt_d<>OpenDt_i ) a"
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '06' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "6", 0)

        '*** Differences in Name ************************
        q = "select scheme,acctno,sp_name,fin_name,remarks from  (select scheme_i as Scheme,sp as AcctNo,name_d AS SP_Name,name_i AS Fin_Name, 'Sanchaypost' as remarks from  (select scheme_d, acctno,cc_d,name_d from dp where man_ed = 'E' ) a,"
        q += " (select scheme_i,sp, name_i from  iy where Man_El = 'E') b  where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(name_d,char(39),'')<>name_i  union "
        q += "  select scheme_i as Scheme,sp as AcctNo,name_d AS SP_Name,name_i AS Fin_Name,'MDE' as remarks from  (select scheme_d, acctno,cc_d,name_d from dp where man_ed = 'M' ) a,"
        q += "  (select scheme_i,sp, name_i from  iy where Man_El = 'M') b  where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(name_d,char(39),'')<>name_i ) a  order by scheme,acctno, remarks"
        rdr = GetDr(q)

        ws.WriteCSV(rdr, FileMode.Append, "Name of Depositor", Recon_file_name)

        q = "select scheme,acctno,sp_name,fin_name,remarks from  (select scheme_i as Scheme,sp as AcctNo,name_d AS SP_Name,name_i AS Fin_Name, 'E' as remarks from  (select scheme_d, acctno,cc_d,name_d from dp where man_ed = 'E' ) a,"
        q += "  (select scheme_i,sp, name_i from  iy where Man_El = 'E') b  where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(name_d,char(39),'')<>name_i  union "
        q += "  select scheme_i as Scheme,sp as AcctNo,name_d AS SP_Name,name_i AS Fin_Name,'M' as remarks from  (select scheme_d, acctno,cc_d,name_d from dp where man_ed = 'M' ) a,"
        q += "  (select scheme_i,sp, name_i from  iy where Man_El = 'M') b  where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(name_d,char(39),'')<>name_i ) a   "
        ' Rule 07 keeps the full names in SP_Diff1 and IY_Diff1.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '07' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "7", 0)

        '*** Differences in Address ************************
        q = "select scheme, acctno,sp_address,fin_address,sp_length, l_length,remarks from  (select scheme_i as Scheme,sp as AcctNo,addrs_d as SP_Address,addrs_i as Fin_Address,len(ltrim(rtrim(addrs_d))) as   SP_Length,len(rtrim(addrs_i)) as L_Length,'Sanchaypost' as remarks from   (select scheme_d, acctno, cc_d, addrs_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, addrs_i from  iy where man_el = 'E' ) b where scheme_d=scheme_i and "
        q += "    cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(rtrim(ltrim(replace(addrs_d,char(39),''))),' ','')<>   replace(replace(addrs_i,char(39),''),' ','')   union   select scheme_i as Scheme,sp as AcctNo,addrs_d as SP_Address,addrs_i as Fin_Address,len(ltrim(rtrim(addrs_d))) as   SP_Length,len(rtrim(addrs_i)) as L_Length,'MDE' as remarks from "
        q += "    (select scheme_d, acctno, cc_d, addrs_d from dp where man_ed = 'M' ) a,   (select scheme_i, SP, addrs_i from  iy where man_el = 'M' ) b where scheme_d=scheme_i and "
        q += "    cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(rtrim(ltrim(replace(addrs_d,char(39),''))),' ','')<>   replace(replace(addrs_i,char(39),''),' ','') ) a    order by scheme,acctno,remarks "
        rdr = GetDr(q)

        ws.WriteCSV(rdr, FileMode.Append, "Address", Recon_file_name)
        ' Only the stored copy cuts each address to its first 50 characters with left(). The
        ' lengths are still those of the full text, and the CSV section above keeps the whole
        ' address.
        q = "select scheme, acctno,left(sp_address,50) as sp_address,left(fin_address,50) as fin_address,sp_length, l_length,remarks from  (select scheme_i as Scheme,sp as AcctNo,addrs_d as SP_Address,addrs_i as Fin_Address,len(ltrim(rtrim(addrs_d))) as   SP_Length,len(rtrim(addrs_i)) as L_Length,'E' as remarks from   (select scheme_d, acctno, cc_d, addrs_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, addrs_i from  iy where man_el = 'E' ) b where scheme_d=scheme_i and "
        q += " cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(rtrim(ltrim(replace(addrs_d,char(39),''))),' ','')<>   replace(replace(addrs_i,char(39),''),' ','')   union   select scheme_i as Scheme,sp as AcctNo,addrs_d as SP_Address,addrs_i as Fin_Address,len(ltrim(rtrim(addrs_d))) as   SP_Length,len(rtrim(addrs_i)) as L_Length,'M' as remarks from "
        q += " (select scheme_d, acctno, cc_d, addrs_d from dp where man_ed = 'M' ) a,   (select scheme_i, SP, addrs_i from  iy where man_el = 'M' ) b where scheme_d=scheme_i and "
        q += " cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(rtrim(ltrim(replace(addrs_d,char(39),''))),' ','')<>   replace(replace(addrs_i,char(39),''),' ','') ) a    "
        ' Rule 08 fills both difference pairs: the addresses go into SP_Diff1 and IY_Diff1, the
        ' lengths into SP_Diff2 and IY_Diff2.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,SP_Diff2,IY_Diff2,ele_man) select '08' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "8", 0)

        '*** Differences in PIN ************************
        q = "select scheme_i as Scheme,sp as AcctNo,pin_d as SP_PIN,pin_i as Fin_PIN,'Sanchaypost' as remarks from  (select scheme_d, acctno, cc_d, pin_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, pin_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and pin_d<>pin_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,pin_d as SP_PIN,pin_i as Fin_PIN,'MDE' as remarks from  (select scheme_d, acctno, cc_d, pin_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, pin_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and pin_d<>pin_i  order by scheme,acctno,remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "Pin", Recon_file_name)

        ' The stored copy drops the ORDER BY because the insert wraps the text as a derived table,
        ' where SQL Server rejects ORDER BY without TOP. The same applies to every stored copy in
        ' this method.
        q = "select scheme_i as Scheme,sp as AcctNo,pin_d as SP_PIN,pin_i as Fin_PIN,'E' as remarks from  (select scheme_d, acctno, cc_d, pin_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, pin_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and pin_d<>pin_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,pin_d as SP_PIN,pin_i as Fin_PIN,'M' as remarks from  (select scheme_d, acctno, cc_d, pin_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, pin_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and pin_d<>pin_i  "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '09' as r_rule,* from (" & q & ") a  "
        Call ExecQry(q1, "ImportDisc", "9", 0)

        '*** Differences in PAN ************************
        q = " select scheme_i as Scheme,sp as AcctNo,pan_d as SP_pan,pan_i as Fin_pan,'Sanchaypost' as remarks from  (select scheme_d, acctno, cc_d, pan_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, pan_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and pan_d<>pan_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,pan_d as SP_pan,pan_i as Fin_pan,'MDE' as remarks from  (select scheme_d, acctno, cc_d, pan_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, pan_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and pan_d<>pan_i  order by scheme,acctno,remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "PAN / UIDAI", Recon_file_name)

        q = " select scheme_i as Scheme,sp as AcctNo,pan_d as SP_pan,pan_i as Fin_pan,'E' as remarks from  (select scheme_d, acctno, cc_d, pan_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, pan_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and pan_d<>pan_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,pan_d as SP_pan,pan_i as Fin_pan,'M' as remarks from  (select scheme_d, acctno, cc_d, pan_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, pan_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and pan_d<>pan_i  "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '10' as r_rule,* from (" & q & ") a"
        Call ExecQry(q1, "ImportDisc", "10", 0)

        '*** Differences in Job Card ************************
        q = "  select scheme_i as Scheme,sp as AcctNo,jc_d as SP_jc,jc_i as Fin_jc,'Sanchaypost' as remarks from  (select scheme_d, acctno, cc_d, jc_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, jc_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and jc_d<>jc_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,jc_d as SP_jc,jc_i as Fin_jc,'MDE' as remarks from  (select scheme_d, acctno, cc_d, jc_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, jc_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and jc_d<>jc_i  order by scheme,acctno,remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "Job Card", Recon_file_name)

        q = " select scheme_i as Scheme,sp as AcctNo,jc_d as SP_jc,jc_i as Fin_jc,'E' as remarks from  (select scheme_d, acctno, cc_d, jc_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, jc_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and jc_d<>jc_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,jc_d as SP_jc,jc_i as Fin_jc,'M' as remarks from  (select scheme_d, acctno, cc_d, jc_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, jc_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and jc_d<>jc_i  "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '11' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "11", 0)

        '*** Differences in Mode ************************
        q = " select scheme, acctno,sp_mode,fin_mode,remarks  from  (select scheme_i as Scheme,sp as AcctNo,actype_d as AccountType,mode_d as SP_Mode,mode_i as Fin_Mode,'Sanchaypost' as remarks from  (select scheme_d, acctno, cc_d, mode_d,ACTYPE_D  from dp where man_ed = 'E' ) a,"
        q += " (select scheme_i, SP, mode_i from  iy where man_el = 'E' ) b   where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and left(mode_d,1)<>left(mode_i,1) and   a.actype_d<>'SD' and mode_d<>'H' "
        q += " union  select scheme_i as Scheme,sp as AcctNo,actype_d as AccountType,mode_d as SP_Mode,mode_i as Fin_Mode,'MDE' as remarks from   (select scheme_d, acctno, cc_d, mode_d,ACTYPE_D  from dp where man_ed = 'M' ) a,   (select scheme_i, SP, mode_i from  iy where man_el = 'M' ) b "
        q += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and left(mode_d,1)<>left(mode_i,1) and  a.actype_d<>'SD' and mode_d<>'H' ) a order by scheme,acctno, remarks  "
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "Mode of Operation", Recon_file_name)

        q = "  select scheme, acctno,sp_mode,fin_mode,remarks  from  (select scheme_i as Scheme,sp as AcctNo,actype_d as AccountType,mode_d as SP_Mode,mode_i as Fin_Mode,'E' as remarks from  (select scheme_d, acctno, cc_d, mode_d,ACTYPE_D  from dp where man_ed = 'E' ) a,"
        q += " (select scheme_i, SP, mode_i from  iy where man_el = 'E' ) b   where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and left(mode_d,1)<>left(mode_i,1) and   a.actype_d<>'SD' and mode_d<>'H' "
        q += " union  select scheme_i as Scheme,sp as AcctNo,actype_d as AccountType,mode_d as SP_Mode,mode_i as Fin_Mode,'M' as remarks from   (select scheme_d, acctno, cc_d, mode_d,ACTYPE_D  from dp where man_ed = 'M' ) a,   (select scheme_i, SP, mode_i from  iy where man_el = 'M' ) b "
        q += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and left(mode_d,1)<>left(mode_i,1) and  a.actype_d<>'SD' and mode_d<>'H' ) a  "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '12' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "12", 0)

        '*** Differences in No. of Holders ************************
        q = "  select scheme_i as Scheme,sp as AcctNo,hold_d as SP_holder,hold_i as Fin_holder,'Sanchaypost' as remarks from  (select scheme_d, acctno, cc_d, hold_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, hold_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and hold_d<>hold_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,hold_d as SP_holder,hold_i as Fin_holder,'MDE' as remarks from  (select scheme_d, acctno, cc_d, hold_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, hold_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and hold_d<>hold_i  order by scheme,acctno,remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "No. of Holders", Recon_file_name)

        q = "  select scheme_i as Scheme,sp as AcctNo,hold_d as SP_holder,hold_i as Fin_holder,'E' as remarks from  (select scheme_d, acctno, cc_d, hold_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, hold_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and hold_d<>hold_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,hold_d as SP_holder,hold_i as Fin_holder,'M' as remarks from  (select scheme_d, acctno, cc_d, hold_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, hold_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and hold_d<>hold_i  "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '13' as r_rule,* from (" & q & " ) a "
        Call ExecQry(q1, "ImportDisc", "13", 0)

        '*** Differences in Nomination ************************
        q = " select scheme, acctno, isnull(sp_nomnumber,'')  as sp_nomnumber, isnull(fin_nomnum,'') as fin_nomnum, remarks from  (select scheme_i as Scheme,sp as AcctNo,NomNo_D as SP_NomNumber,NomNo_I as Fin_NomNum, 'Sanchaypost' as remarks from  (select scheme_d, acctno, cc_d, cast(nomno_d as varchar) as NomNo_D from dp where man_ed = 'E'  and NomNo_D is not null ) a,  (select scheme_i, SP, nomno_i from  iy where man_el = 'E' ) b where "
        q += " scheme_d=scheme_i  and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((NomNo_d is not null and  nomno_i is  null)or nomno_d <>left(Nomno_i,len(nomno_d)) ) union select scheme_i as Scheme,sp as AcctNo,NomNo_D as SP_NomNumber,NomNo_I as Fin_NomNum, 'MDE' as remarks from  (select scheme_d, acctno, cc_d, cast(nomno_d as varchar) as NomNo_D from dp where man_ed = 'M'  and NomNo_D is not null ) a,  (select scheme_i, SP, nomno_i from  iy where man_el = 'M' ) b where "
        q += " scheme_d=scheme_i  and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((NomNo_d is not null and  nomno_i is  null) or nomno_d <>left(Nomno_i,len(nomno_d)) ) ) a   order by scheme,acctno,remarks "
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "Nomination Regn.", Recon_file_name)

        ' The stored copy replaces null with an empty string in both number columns before they
        ' reach SP_Diff1 and IY_Diff1, just as the CSV version above does.
        q = " select scheme, acctno, isnull(sp_nomnumber,'') as sp_nomnumber, isnull(fin_nomnum,'') as fin_nomnum, remarks from  (select scheme_i as Scheme,sp as AcctNo,NomNo_D as SP_NomNumber,NomNo_I as Fin_NomNum, 'E' as remarks from  (select scheme_d, acctno, cc_d, cast(nomno_d as varchar) as NomNo_D from dp where man_ed = 'E'  and NomNo_D is not null ) a,  (select scheme_i, SP, nomno_i from  iy where man_el = 'E' ) b where "
        q += " scheme_d=scheme_i  and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((NomNo_d is not null and  nomno_i is  null)or nomno_d <>left(Nomno_i,len(nomno_d)) ) union select scheme_i as Scheme,sp as AcctNo,NomNo_D as SP_NomNumber,NomNo_I as Fin_NomNum, 'M' as remarks from  (select scheme_d, acctno, cc_d, cast(nomno_d as varchar) as NomNo_D from dp where man_ed = 'M'  and NomNo_D is not null ) a,  (select scheme_i, SP, nomno_i from  iy where man_el = 'M' ) b where "
        q += " scheme_d=scheme_i  and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((NomNo_d is not null and  nomno_i is  null) or nomno_d <>left(Nomno_i,len(nomno_d)) ) ) a   "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '14' as r_rule,* from (" & q & " ) a "
        Call ExecQry(q1, "ImportDisc", "14", 0)

        '*** Differences in Nomination Count ************************
        q = " select scheme, acctno, sp_nomnumber, fin_nomnum, remarks from  (select scheme_i as Scheme,sp as AcctNo,Nomcnt_D as SP_NomNumber,Nomcnt_I as Fin_NomNum, 'Sanchaypost' as remarks from  (select scheme_d, acctno, cc_d, cast(Nomcnt_d as varchar) as Nomcnt_D from dp where man_ed = 'E'  and Nomcnt_D is not null ) a,  (select scheme_i, SP, Nomcnt_i from  iy where man_el = 'E' ) b where "
        q += " scheme_d=scheme_i  and Nomcnt_D > 0  and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((Nomcnt_d is not null and  Nomcnt_i is  null)or Nomcnt_d <>left(Nomcnt_i,len(Nomcnt_d)) ) union select scheme_i as Scheme,sp as AcctNo,Nomcnt_D as SP_NomNumber,Nomcnt_I as Fin_NomNum, 'MDE' as remarks from  (select scheme_d, acctno, cc_d, cast(Nomcnt_d as varchar) as Nomcnt_D from dp where man_ed = 'M'  and Nomcnt_D is not null ) a,  (select scheme_i, SP, Nomcnt_i from  iy where man_el = 'M' ) b where "
        q += " scheme_d=scheme_i   and Nomcnt_D > 0 and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((Nomcnt_d is not null and  Nomcnt_i is  null) or Nomcnt_d <>left(Nomcnt_i,len(Nomcnt_d)) ) ) a   order by scheme,acctno,remarks "
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "Nomination Count", Recon_file_name)

        ' Unlike the CSV version, the stored copy replaces null counts with 0 before they reach
        ' SP_Diff1 and IY_Diff1.
        q = " select scheme, acctno, isnull(sp_nomnumber,0) as sp_nomnumber, isnull(fin_nomnum,0) as fin_nomnum,remarks from (select scheme_i as Scheme,sp as AcctNo,Nomcnt_D as SP_NomNumber,Nomcnt_I as Fin_NomNum, 'E' as remarks from  (select scheme_d, acctno, cc_d, cast(Nomcnt_d as varchar) as Nomcnt_D from dp where man_ed = 'E'  and Nomcnt_D is not null ) a,  (select scheme_i, SP, Nomcnt_i from  iy where man_el = 'E' ) b where "
        q += " scheme_d=scheme_i   and Nomcnt_D > 0 and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((Nomcnt_d is not null and  Nomcnt_i is  null)or Nomcnt_d <>left(Nomcnt_i,len(Nomcnt_d)) ) union select scheme_i as Scheme,sp as AcctNo,Nomcnt_D as SP_NomNumber,Nomcnt_I as Fin_NomNum, 'M' as remarks from  (select scheme_d, acctno, cc_d, cast(Nomcnt_d as varchar) as Nomcnt_D from dp where man_ed = 'M'  and Nomcnt_D is not null ) a,  (select scheme_i, SP, Nomcnt_i from  iy where man_el = 'M' ) b where "
        q += " scheme_d=scheme_i   and Nomcnt_D > 0 and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((Nomcnt_d is not null and  Nomcnt_i is  null) or Nomcnt_d <>left(Nomcnt_i,len(Nomcnt_d)) ) ) a   "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '15' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "15", 0)

        '*** Differences in Status************************
        q = "select scheme, acctno,sp_status,fin_status,remarks from (select scheme_i as Scheme,sp as AcctNo,status_d as SP_Status,status_i as Fin_Status, 'Sanchaypost' as remarks  from  (select scheme_d, acctno, cc_d, status_d from dp where man_ed = 'E' ) a,"
        q += " (select scheme_i, SP, status_i from  iy where man_el = 'E' ) b  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and status_d<>case status_i when 'y' then 's' else 'o' end and status_d='s' union "
        q += " select scheme_i as Scheme,sp as AcctNo,status_d as SP_Status,status_i as Fin_Status, 'MDE' as remarks  from  (select scheme_d, acctno, cc_d, status_d from dp where man_ed = 'M' ) a,   (select scheme_i, SP, status_i from  iy where man_el = 'M' ) b"
        q += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and status_d<>case status_i when 'y' then 's' else 'o' end and status_d='s' ) a order by Scheme, AcctNo,remarks "
        ' In this section the rule 16 insert runs before the CSV write. The reader obtained here
        ' is written out only after the stored rows have been added; the insert touches
        ' Migration_Disc, not dp or iy.
        rdr = GetDr(q)

        q = " select scheme, acctno,sp_status,fin_status,remarks from (select scheme_i as Scheme,sp as AcctNo,status_d as SP_Status,status_i as Fin_Status, 'E' as remarks  from  (select scheme_d, acctno, cc_d, status_d from dp where man_ed = 'E' ) a,"
        q += " (select scheme_i, SP, status_i from  iy where man_el = 'E' ) b  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and status_d<>case status_i when 'y' then 's' else 'o' end and status_d='s' union "
        q += " select scheme_i as Scheme,sp as AcctNo,status_d as SP_Status,status_i as Fin_Status, 'M' as remarks  from  (select scheme_d, acctno, cc_d, status_d from dp where man_ed = 'M' ) a,   (select scheme_i, SP, status_i from  iy where man_el = 'M' ) b"
        q += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and status_d<>case status_i when 'y' then 's' else 'o' end and status_d='s' ) a "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '16' as r_rule,* from (" & q & " ) a "
        Call ExecQry(q1, "ImportDisc", "16", 0)
        ws.WriteCSV(rdr, FileMode.Append, "Account Status", Recon_file_name)

        '*** Differences in Pledge************************
        q = "select scheme,acctno,sp_pledged,fin_pledged,remarks from (select scheme_i as Scheme,sp as AcctNo,pledge_d as SP_Pledged,pledge_i as Fin_Pledged, 'Sanchaypost' as remarks from (select scheme_d, acctno, cc_d, pledge_d from dp where man_ed = 'E' ) a,"
        q += " (select scheme_i, SP, pledge_i from  iy where man_el = 'E' ) b   where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case pledge_d when 1 then 'Y' else 'N'   end <> pledge_i and scheme_d in ('KVP','NSC','TD') and pledge_d is not null "
        q += " union  select scheme_i as Scheme,sp as AcctNo,pledge_d as SP_Pledged,pledge_i as Fin_Pledged, 'MDE' as remarks from  (select scheme_d, acctno, cc_d, pledge_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, pledge_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case pledge_d when 1 then 'Y' else 'N'"
        q += " end <> pledge_i and scheme_d in ('KVP','NSC','TD') and pledge_d is not null ) a order by scheme,acctno,remarks "
        rdr = GetDr(q)

        ws.WriteCSV(rdr, FileMode.Append, "Pledge Status", Recon_file_name)

        q = "select scheme,acctno,sp_pledged,fin_pledged,remarks from (select scheme_i as Scheme,sp as AcctNo,pledge_d as SP_Pledged,pledge_i as Fin_Pledged, 'E' as remarks from (select scheme_d, acctno, cc_d, pledge_d from dp where man_ed = 'E' ) a,"
        q += " (select scheme_i, SP, pledge_i from  iy where man_el = 'E' ) b   where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case pledge_d when 1 then 'Y' else 'N'   end <> pledge_i and scheme_d in ('KVP','NSC','TD') and pledge_d is not null "
        q += " union  select scheme_i as Scheme,sp as AcctNo,pledge_d as SP_Pledged,pledge_i as Fin_Pledged, 'M' as remarks from  (select scheme_d, acctno, cc_d, pledge_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, pledge_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case pledge_d when 1 then 'Y' else 'N'"
        q += " end <> pledge_i and scheme_d in ('KVP','NSC','TD') and pledge_d is not null ) a  "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '17' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "17", 0)

        '*** Differences in Unused Cheque ************************
        q = " select scheme_i as Scheme,sp as AcctNo,unchq_d as SP_UnusedCheques,unchq_i as Fin_UnusedCheques,'Sanchaypost' as remarks from  (select scheme_d, acctno, cc_d, unchq_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, unchq_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and unchq_d<>unchq_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,unchq_d as SP_UnusedCheques,unchq_i as Fin_UnusedCheques,'MDE' as remarks from  (select scheme_d, acctno, cc_d, unchq_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, unchq_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and unchq_d<>unchq_i  order by scheme,acctno,remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "Unused Cheques", Recon_file_name)

        q = " select scheme_i as Scheme,sp as AcctNo,unchq_d as SP_UnusedCheques,unchq_i as Fin_UnusedCheques,'E' as remarks from  (select scheme_d, acctno, cc_d, unchq_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, unchq_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and unchq_d<>unchq_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,unchq_d as SP_UnusedCheques,unchq_i as Fin_UnusedCheques,'M' as remarks from  (select scheme_d, acctno, cc_d, unchq_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, unchq_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and unchq_d<>unchq_i  "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '18' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "18", 0)

        '*** Differences in Stopped Cheque ************************
        q = " select scheme_i as Scheme,sp as AcctNo,stchq_d as SP_StoppedCheques,stchq_i as Fin_StoppedCheques,'Sanchaypost' as remarks from  (select scheme_d, acctno, cc_d, stchq_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, stchq_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and stchq_d<>stchq_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,stchq_d as SP_StoppedCheques,stchq_i as Fin_StoppedCheques,'MDE' as remarks from  (select scheme_d, acctno, cc_d, stchq_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, stchq_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and stchq_d<>stchq_i  order by scheme,acctno,remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "Stopped Cheques", Recon_file_name)

        q = " select scheme_i as Scheme,sp as AcctNo,stchq_d as SP_StoppedCheques,stchq_i as Fin_StoppedCheques,'E' as remarks from  (select scheme_d, acctno, cc_d, stchq_d from dp where man_ed = 'E' ) a,   (select scheme_i, SP, stchq_i from  iy where man_el = 'E' ) b"
        q += " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and stchq_d<>stchq_i   union "
        q += " select scheme_i as Scheme,sp as AcctNo,stchq_d as SP_StoppedCheques,stchq_i as Fin_StoppedCheques,'M' as remarks from  (select scheme_d, acctno, cc_d, stchq_d from dp where man_ed = 'M' ) a,"
        q += " (select scheme_i, SP, stchq_i from  iy where man_el = 'M' ) b   where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and stchq_d<>stchq_i  "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '19' as r_rule,* from (" & q & " ) a "
        Call ExecQry(q1, "ImportDisc", "19", 0)

        '************************************************
        '*** Differences in Discontinued accounts
        '***********************************************
        q = "select scheme,acctno,sp_discontinued,fin_discontinued,dlt_d,dlt_i,remarks from (select scheme_i as Scheme,sp as AcctNo,discont_d as SP_Discontinued,discont_i as Fin_Discontinued,dlt_d,dlt_i, 'Sanchaypost' as remarks from (select scheme_d,acctno,discont_d,dlt_d  from post.dbo.dp where man_ed = 'E') a,"
        q += " (select scheme_i,sp,discont_i,dlt_i  from post.dbo.iy where Man_El = 'E') b    where scheme_d=scheme_i and cast(acctno as varchar)=sp and discont_i<>discont_d and discont_d is not null union select scheme_i as Scheme,sp as AcctNo,discont_d as SP_Discontinued,discont_i as Fin_Discontinued,dlt_d,dlt_i, "
        q += " 'MDE' as remarks from (select scheme_d,acctno,discont_d,dlt_d  from post.dbo.dp where man_ed = 'M') a,(select scheme_i,sp,discont_i,dlt_i  from post.dbo.iy where Man_El = 'M') b    "
        q += " where scheme_d=scheme_i and cast(acctno as varchar)=sp and discont_i<>discont_d and discont_d is not null ) a order by scheme,acctno, remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "Discontinued Accounts", Recon_file_name)
        q = "select scheme,acctno,sp_discontinued,fin_discontinued,dlt_d,dlt_i,remarks from (select scheme_i as Scheme,sp as AcctNo,discont_d as SP_Discontinued,discont_i as Fin_Discontinued,dlt_d,dlt_i, 'E' as remarks from (select scheme_d,acctno,discont_d,dlt_d  from post.dbo.dp where man_ed = 'E') a,"
        q += " (select scheme_i,sp,discont_i,dlt_i  from post.dbo.iy where Man_El = 'E') b    where scheme_d=scheme_i and cast(acctno as varchar)=sp and discont_i<>discont_d and discont_d is not null union select scheme_i as Scheme,sp as AcctNo,discont_d as SP_Discontinued,discont_i as Fin_Discontinued,dlt_d,dlt_i, "
        q += " 'M' as remarks from (select scheme_d,acctno,discont_d,dlt_d  from post.dbo.dp where man_ed = 'M') a,(select scheme_i,sp,discont_i,dlt_i  from post.dbo.iy where Man_El = 'M') b    "
        q += " where scheme_d=scheme_i and cast(acctno as varchar)=sp and discont_i<>discont_d and discont_d is not null ) a "
        ' Rule 20 fills SP_Diff1 and IY_Diff1 with the discontinued values, and SP_Diff2 and
        ' IY_Diff2 with dlt_d and dlt_i.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,SP_Diff2,IY_Diff2,ele_man) select '20' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "20", 0)

        '*** Differences in SI Account************************
        Call ExecQry("update IY set linkac_i='Y' where scheme_i='RD' and siac_i='Y'", "CompareRecon", "RD-SI", 0)
        ' The update just before this sets linkac_i to 'Y' on every iy RD row with siac_i 'Y', and
        ' the change stays in iy, so those rows drop out of this check. A pair is reported when dp
        ' has an siac_d value and iy LinkAC_I is exactly ''. A null LinkAC_I fails that test and
        ' is not reported.
        q = "select scheme_i as Scheme,sp as AcctNo,siac_d as SP_SI_Acctno,SIac_i as Fin_SI_Acctno,'Sanchaypost' as remarks  from (select scheme_d,acctno,cc_d,siac_d  from post.dbo.dp where man_ed = 'E') a,(select scheme_i,sp,discont_i,siac_i,LinkAC_I   from post.dbo.iy where Man_El = 'E') b    "
        q += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and siac_d is not null and LinkAC_I='' union select scheme_i as Scheme,sp as AcctNo,siac_d as SP_SI_Acctno,SIac_i as Fin_SI_Acctno,'MDE' as remarks  from (select scheme_d,acctno,cc_d,siac_d  from post.dbo.dp where man_ed = 'M') a,"
        q += " (select scheme_i,sp,discont_i,siac_i,LinkAC_I   from post.dbo.iy where Man_El = 'M') b  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and siac_d is not null and LinkAC_I='' order by scheme,acctno,remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "SI Accounts", Recon_file_name)
        q = "select scheme_i as Scheme,sp as AcctNo,siac_d as SP_SI_Acctno,SIac_i as Fin_SI_Acctno,'E' as remarks  from (select scheme_d,acctno,cc_d,siac_d  from post.dbo.dp where man_ed = 'E') a,(select scheme_i,sp,discont_i,siac_i,LinkAC_I   from post.dbo.iy where Man_El = 'E') b    "
        q += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and siac_d is not null and LinkAC_I='' union select scheme_i as Scheme,sp as AcctNo,siac_d as SP_SI_Acctno,SIac_i as Fin_SI_Acctno,'M' as remarks  from (select scheme_d,acctno,cc_d,siac_d  from post.dbo.dp where man_ed = 'M') a,"
        q += " (select scheme_i,sp,discont_i,siac_i,LinkAC_I   from post.dbo.iy where Man_El = 'M') b  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and siac_d is not null and LinkAC_I='' "
        ' Rule 21 stores siac_d and SIac_i; discont_i is selected inside the iy subquery but not
        ' passed out.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '21' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "21", 0)

        '*** Differences in History Trans************************
        q = "select scheme_i as Scheme,sp as AcctNo,hist_d as SP_HistoryTrans,Hist_i as Fin_HistoryTrans,'Sanchaypost' as remarks from (select scheme_d,acctno,cc_d,hist_d  from post.dbo.dp where man_ed = 'E') a,(select scheme_i,sp,hist_i  from post.dbo.iy where Man_El = 'E') b    "
        q += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and hist_d<>Hist_i union select scheme_i as Scheme,sp as AcctNo,hist_d as SP_HistoryTrans,Hist_i as Fin_HistoryTrans,'MDE' as remarks from (select scheme_d,acctno,cc_d,hist_d  from post.dbo.dp where man_ed = 'M') a,"
        q += " (select scheme_i,sp,hist_i  from post.dbo.iy where Man_El = 'M') b    where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and hist_d<>Hist_i order by scheme,acctno,remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "History Transactions", Recon_file_name)

        q = "select scheme_i as Scheme,sp as AcctNo,hist_d as SP_HistoryTrans,Hist_i as Fin_HistoryTrans,'E' as remarks from (select scheme_d,acctno,cc_d,hist_d  from post.dbo.dp where man_ed = 'E') a,(select scheme_i,sp,hist_i  from post.dbo.iy where Man_El = 'E') b    "
        q += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and hist_d<>Hist_i union select scheme_i as Scheme,sp as AcctNo,hist_d as SP_HistoryTrans,Hist_i as Fin_HistoryTrans,'M' as remarks from (select scheme_d,acctno,cc_d,hist_d  from post.dbo.dp where man_ed = 'M') a,"
        q += " (select scheme_i,sp,hist_i  from post.dbo.iy where Man_El = 'M') b    where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and hist_d<>Hist_i "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '22' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "22", 0)

        '*** Differences in Agent ID************************
        q = "select scheme_i, SP, sp_agentid, fin_agentid,remarks from (select scheme_i,sp,agentid_d as SP_AgentID,agentid_i as Fin_AgentID,'Sanchaypost' as remarks  from (select scheme_d,acctno,cc_d,agentid_d from post.dbo.dp where man_ed = 'E') a,"
        q += " (select scheme_i,sp,agentid_i  from post.dbo.iy where Man_El = 'E') b    where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(replace(replace(replace(replace(replace(replace(replace(replace(agentid_d,'/',''),'-',''),'[',''),']',''),' ',''),'(',''),')',''),'=',''),'.','')<>agentid_i "
        q += " and agentid_i<>'' union select scheme_i,sp,agentid_d as SP_AgentID,agentid_i as Fin_AgentID,'MDE' as remarks  from (select scheme_d,acctno,cc_d,agentid_d from post.dbo.dp where man_ed = 'M') a,(select scheme_i,sp,agentid_i  from post.dbo.iy where Man_El = 'M') b    "
        q += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(replace(replace(replace(replace(replace(replace(replace(replace(agentid_d,'/',''),'-',''),'[',''),']',''),' ',''),'(',''),')',''),'=',''),'.','')<>agentid_i and agentid_i<>'' ) a order by scheme_i,sp,remarks "
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "Agent ID", Recon_file_name)

        q = "select scheme_i, SP, sp_agentid, fin_agentid,remarks from (select scheme_i,sp,agentid_d as SP_AgentID,agentid_i as Fin_AgentID,'E' as remarks  from (select scheme_d,acctno,cc_d,agentid_d from post.dbo.dp where man_ed = 'E') a,"
        q += " (select scheme_i,sp,agentid_i  from post.dbo.iy where Man_El = 'E') b    where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(replace(replace(replace(replace(replace(replace(replace(replace(agentid_d,'/',''),'-',''),'[',''),']',''),' ',''),'(',''),')',''),'=',''),'.','')<>agentid_i "
        q += " and agentid_i<>'' union select scheme_i,sp,agentid_d as SP_AgentID,agentid_i as Fin_AgentID,'M' as remarks  from (select scheme_d,acctno,cc_d,agentid_d from post.dbo.dp where man_ed = 'M') a,(select scheme_i,sp,agentid_i  from post.dbo.iy where Man_El = 'M') b    "
        q += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(replace(replace(replace(replace(replace(replace(replace(replace(agentid_d,'/',''),'-',''),'[',''),']',''),' ',''),'(',''),')',''),'=',''),'.','')<>agentid_i and agentid_i<>'' ) a "
        ' The outer columns here are scheme_i and SP rather than Scheme and AcctNo, but the insert
        ' fills by position, so they still land in Scheme and acctno.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '23' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "23", 0)


        '*** Loan A/Cs not migrated in Finacle ************************
        q = "select scheme,loanaccount,remark1,remarks from (select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remark1,'Sanchaypost' as remarks from  (select scheme_d,acctno,LinkAc_D   from post.dbo.dp where man_ed = 'E') a"
        q += " where scheme_d='PPF' and linkac_d is not null and cast(acctno as varchar) not in (select sp  from iy where product='LNPPF' and Man_El ='E') union select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remark1,'MDE' as remarks from  (select scheme_d,acctno,LinkAc_D   from post.dbo.dp where man_ed = 'M') a"
        q += " where scheme_d='PPF' and linkac_d is not null and cast(acctno as varchar) not in (select sp  from iy where product='LNPPF' and Man_El ='M') ) a order by LoanAccount ,remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "PPF Loan A/c not Migrated in Finacle", Recon_file_name)

        q = "select scheme,loanaccount,remark1,remarks from (select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remark1,'E' as remarks from  (select scheme_d,acctno,LinkAc_D   from post.dbo.dp where man_ed = 'E') a"
        q += " where scheme_d='PPF' and linkac_d is not null and cast(acctno as varchar) not in (select sp  from iy where product='LNPPF' and Man_El ='E') union select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remark1,'M' as remarks from  (select scheme_d,acctno,LinkAc_D   from post.dbo.dp where man_ed = 'M') a"
        q += " where scheme_d='PPF' and linkac_d is not null and cast(acctno as varchar) not in (select sp  from iy where product='LNPPF' and Man_El ='M') ) a "
        ' The constant 'Not Migrated' fills SP_Diff1 for rule 24. No iy value is stored, because
        ' there is no matching iy row.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,ele_man) select '24' as r_rule,* from (" & q & " ) a "
        Call ExecQry(q1, "ImportDisc", "24", 0)

        '*** RD Loan A/C not Migrated in Finacle ************************
        q = "select scheme, loanaccount,remarks1, remarks from (select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remarks1,'Sanchaypost' as remarks from (select scheme_d,acctno,LinkAc_D   from post.dbo.dp where man_ed = 'E') a where scheme_d='RD' and linkac_d is not null and cast(acctno as varchar) not in "
        q += " (select sp  from iy where product='LARD' and Man_El ='E') union select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remarks1,'MDE' as remarks from (select scheme_d,acctno,LinkAc_D   from post.dbo.dp where man_ed = 'M') a where scheme_d='RD' and linkac_d is not null and cast(acctno as varchar) not in "
        q += " (select sp  from iy where product='LARD' and Man_El ='M') ) a order by loanaccount, remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "RD Loan A/c  not Migrated in Finacle", Recon_file_name)

        q = "select scheme, loanaccount,remarks1, remarks from (select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remarks1,'E' as remarks from (select scheme_d,acctno,LinkAc_D   from post.dbo.dp where man_ed = 'E') a where scheme_d='RD' and linkac_d is not null and cast(acctno as varchar) not in "
        q += " (select sp  from iy where product='LARD' and Man_El ='E') union select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remarks1,'M' as remarks from (select scheme_d,acctno,LinkAc_D   from post.dbo.dp where man_ed = 'M') a where scheme_d='RD' and linkac_d is not null and cast(acctno as varchar) not in "
        q += " (select sp  from iy where product='LARD' and Man_El ='M') ) a "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,ele_man) select '25' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "25", 0)

        '*** Differences in RD Loan Balances ************************
        q = "select  Acctno , UnpdInt_D ,balance_i ,remarks    from  (select acctno, unpdint_d , balance_i,'Sanchaypost' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0   else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LARD' and Man_El ='E') a,"
        q += " (select acctno, unpdint_d from post.dbo.dp where Scheme_D = 'RD'and LinkAc_D is not null and man_ed ='E') b where b.acctno = a.sp  and a.balance_i <> b.UnpdInt_D  union  select acctno, unpdint_d , balance_i,'MDE' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0  "
        q += " else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LARD' and Man_El ='M') a, (select acctno, unpdint_d from post.dbo.dp where Scheme_D = 'RD'and LinkAc_D is not null and man_ed ='M') b where b.acctno = a.sp  and a.balance_i <> b.UnpdInt_D ) a order by acctno,remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "RDL Balance Difference", Recon_file_name)

        q = "select  Acctno , UnpdInt_D ,balance_i ,remarks    from  (select acctno, unpdint_d , balance_i,'E' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0   else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LARD' and Man_El ='E') a,"
        q += " (select acctno, unpdint_d from post.dbo.dp where Scheme_D = 'RD'and LinkAc_D is not null and man_ed ='E') b where b.acctno = a.sp  and a.balance_i <> b.UnpdInt_D  union  select acctno, unpdint_d , balance_i,'M' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0  "
        q += " else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LARD' and Man_El ='M') a, (select acctno, unpdint_d from post.dbo.dp where Scheme_D = 'RD'and LinkAc_D is not null and man_ed ='M') b where b.acctno = a.sp  and a.balance_i <> b.UnpdInt_D ) a "
        ' The scheme is supplied as the constant 'RDL' ahead of the inner columns, so acctno,
        ' unpdint_d, balance_i and the E/M code fill acctno, SP_Diff1, IY_Diff1 and ele_man, in
        ' that order.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '28' as r_rule,'RDL' as scheme,* from (" & q & " ) a "
        Call ExecQry(q1, "ImportDisc", "28", 0)

        '*** Differences in PPF Loan Balances ************************
        q = " select  acctno, UnpdInt_D,balance_i ,remarks   from  (select acctno, unpdint_d , balance_i,'Sanchaypost' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0   else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LNPPF' and man_el = 'E') a,"
        q += " (select acctno, unpdint_d from post.dbo.dp where Scheme_D = 'PPF'and LinkAc_D is not null and man_ed = 'E') b  where b.acctno = a.sp and a.balance_i <> b.UnpdInt_D   union  select acctno, unpdint_d , balance_i,'MDE' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0  "
        q += " else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LNPPF' and man_el = 'M') a, (select acctno, unpdint_d from post.dbo.dp where Scheme_D = 'PPF'and LinkAc_D is not null and man_ed = 'M') b  where b.acctno = a.sp and a.balance_i <> b.UnpdInt_D  ) a  order by acctno, remarks"
        rdr = GetDr(q)
        ws.WriteCSV(rdr, FileMode.Append, "PPL Balance Difference", Recon_file_name)

        q = "  select  acctno, UnpdInt_D,balance_i ,remarks   from  (select acctno, unpdint_d , balance_i,'E' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0   else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LNPPF' and man_el = 'E') a,"
        q += "  (select acctno, unpdint_d from post.dbo.dp where Scheme_D = 'PPF'and LinkAc_D is not null and man_ed = 'E') b  where b.acctno = a.sp and a.balance_i <> b.UnpdInt_D   union  select acctno, unpdint_d , balance_i,'M' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0  "
        q += "  else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LNPPF' and man_el = 'M') a, (select acctno, unpdint_d from post.dbo.dp where Scheme_D = 'PPF'and LinkAc_D is not null and man_ed = 'M') b  where b.acctno = a.sp and a.balance_i <> b.UnpdInt_D  ) a  "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) select '29' as r_rule,'PPL' as scheme,* from (" & q & " ) a "
        Call ExecQry(q1, "ImportDisc", "29", 0)

        '*************************************************
        '*** DLT changes ************************
        '***********************************************
        q = "select scheme,acctno,sp_dlt,fin_dlt ,remarks from  (select scheme_i as Scheme,sp as AcctNo,dlt_d as SP_DLT,dlt_i as Fin_DLT,'Sanchaypost' as remarks from (select scheme_d,acctno,cc_d,dlt_d  from post.dbo.dp where man_ed = 'E') a,"
        q += "  (select scheme_i,sp,dlt_i  from post.dbo.iy where Man_El = 'E') b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and dlt_d<>dlt_i and dlt_i<>'01/01/1900'  union  select scheme_i as Scheme,sp as AcctNo,dlt_d as SP_DLT,dlt_i as Fin_DLT,'MDE' as remarks from "
        q += "  (select scheme_d,acctno,cc_d,dlt_d  from post.dbo.dp where man_ed = 'M') a,(select scheme_i,sp,dlt_i  from post.dbo.iy where Man_El = 'M') b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and dlt_d<>dlt_i and dlt_i<>'01/01/1900'  ) a order by scheme,acctno,remarks"

        rdr = GetDr(q)

        ws.WriteCSV(rdr, FileMode.Append, "DLT", Recon_file_name)

        q = "select scheme,acctno,sp_dlt,fin_dlt ,remarks from  (select scheme_i as Scheme,sp as AcctNo,dlt_d as SP_DLT,dlt_i as Fin_DLT,'E' as remarks from (select scheme_d,acctno,cc_d,dlt_d  from post.dbo.dp where man_ed = 'E') a,"
        q += "  (select scheme_i,sp,dlt_i  from post.dbo.iy where Man_El = 'E') b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and dlt_d<>dlt_i and dlt_i<>'01/01/1900'  union  select scheme_i as Scheme,sp as AcctNo,dlt_d as SP_DLT,dlt_i as Fin_DLT,'M' as remarks from "
        q += "  (select scheme_d,acctno,cc_d,dlt_d  from post.dbo.dp where man_ed = 'M') a,(select scheme_i,sp,dlt_i  from post.dbo.iy where Man_El = 'M') b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and dlt_d<>dlt_i and dlt_i<>'01/01/1900'  ) a "
        ' Rule 30 stores dlt_d in SP_Diff1 and dlt_i in iy_diff1.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,iy_diff1,ele_man) select '30' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "30", 0)

        '*************************************************
        '*** Differences in Duplicate Certificates************************
        '***********************************************
        q = "select  scheme,AcctNo, remarks  from ( select scheme_i as Scheme,sp as AcctNo,'Sanchaypost' as remarks from (select scheme_d,acctno,cc_d,dupcert_d  from post.dbo.dp where man_ed = 'E') a,(select scheme_i,sp,dupcert_i  from post.dbo.iy where Man_El = 'E') b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case dupcert_d when 1 then 'Y' else '' "
        q += "  end<>dupcert_i and dupcert_d is not null union  select scheme_i as Scheme,sp as AcctNo,'MDE' as remarks from (select scheme_d,acctno,cc_d,dupcert_d  from post.dbo.dp where man_ed = 'M') a,(select scheme_i,sp,dupcert_i  from post.dbo.iy where Man_El = 'M') b    "
        q += "  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case dupcert_d when 1 then 'Y' else ''  end<>dupcert_i and dupcert_d is not null ) a order by scheme, acctno,remarks "

        rdr = GetDr(q)

        ws.WriteCSV(rdr, FileMode.Append, "Duplicate Certificates", Recon_file_name)

        q = "select  scheme,AcctNo, remarks  from ( select scheme_i as Scheme,sp as AcctNo,'E' as remarks from (select scheme_d,acctno,cc_d,dupcert_d  from post.dbo.dp where man_ed = 'E') a,(select scheme_i,sp,dupcert_i  from post.dbo.iy where Man_El = 'E') b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case dupcert_d when 1 then 'Y' else '' "
        q += "  end<>dupcert_i and dupcert_d is not null union  select scheme_i as Scheme,sp as AcctNo,'M' as remarks from (select scheme_d,acctno,cc_d,dupcert_d  from post.dbo.dp where man_ed = 'M') a,(select scheme_i,sp,dupcert_i  from post.dbo.iy where Man_El = 'M') b    "
        q += "  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case dupcert_d when 1 then 'Y' else ''  end<>dupcert_i and dupcert_d is not null ) a  "

        ' Rule 31 stores only the scheme, the account and the E/M code; neither flag value is
        ' kept.
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,ele_man) select '31' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "31", 0)

        '*************************************************
        '*** Differences in TDS Exemption************************
        '***********************************************
        q = " select scheme, acctno,sp_exempted, fin_exempted,remarks from  (select scheme_i as Scheme,sp as AcctNo,TDS_D as SP_Exempted,TDS_I as Fin_Exempted,'Sanchaypost' as remarks from (select scheme_d,acctno,cc_d,tds_d  from post.dbo.dp where man_ed = 'E') a,(select scheme_i,sp,TDS_I   from post.dbo.iy where Man_El = 'E') b    "
        q += "  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and tds_d<>tds_i and  scheme_d='scs'   union  select scheme_i as Scheme,sp as AcctNo,TDS_D as SP_Exempted,TDS_I as Fin_Exempted,'MDE' as remarks from (select scheme_d,acctno,cc_d,tds_d  from post.dbo.dp where man_ed = 'M') a,"
        q += "  (select scheme_i,sp,TDS_I   from post.dbo.iy where Man_El = 'M') b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and tds_d<>tds_i and  scheme_d='scs' ) a   order by acctno, remarks"
        rdr = GetDr(q)

        ws.WriteCSV(rdr, FileMode.Append, "TDS Exemption", Recon_file_name)

        q = " select scheme, acctno,sp_exempted, fin_exempted,remarks from  (select scheme_i as Scheme,sp as AcctNo,TDS_D as SP_Exempted,TDS_I as Fin_Exempted,'E' as remarks from (select scheme_d,acctno,cc_d,tds_d  from post.dbo.dp where man_ed = 'E') a,(select scheme_i,sp,TDS_I   from post.dbo.iy where Man_El = 'E') b    "
        q += "  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and tds_d<>tds_i and  scheme_d='scs'   union  select scheme_i as Scheme,sp as AcctNo,TDS_D as SP_Exempted,TDS_I as Fin_Exempted,'M' as remarks from (select scheme_d,acctno,cc_d,tds_d  from post.dbo.dp where man_ed = 'M') a,"
        q += "  (select scheme_i,sp,TDS_I   from post.dbo.iy where Man_El = 'M') b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and tds_d<>tds_i and  scheme_d='scs' ) a   "
        q1 = "insert into post.dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,iy_diff1,ele_man) select '32' as r_rule,* from (" & q & ") a "
        Call ExecQry(q1, "ImportDisc", "32", 0)

        ' Shown once every statement above has returned.
        MsgBox("Finished comparison!", MsgBoxStyle.Exclamation, "CBS Migration Keys - DMCC ")

    End Sub
End Class
