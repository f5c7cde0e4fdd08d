Imports System.Data.SqlClient, kslCrypto.CStrings

Partial Public Class ReconciliationForm
    Inherits Form

    ''' <summary>
    ''' Builds the whole reconciliation in one pass on the UI thread. It seeds Migration_Summary
    ''' rows by m_type and fills their dp-side and iy-side totals. Then, for each check, it writes a
    ''' report section with readable group labels and stores the same rows in Migration_Disc under a
    ''' two-digit rule code. Order matters in three places: seeds before the updates that fill them,
    ''' the Create write before any Append, and the iy update before the SI check.
    ''' </summary>
    Private Sub CompareRecon1()
        ' The wait cursor is set before any database work, so it covers every seed, summary query,
        ' update, file write and insert that follows. All of them run one after another inside
        ' this single call, ending in the closing message box.
        Cursor = Cursors.WaitCursor

        ' One writer serves the whole run. Every report section goes through it to the same file
        ' name, fn. Only the first summary section opens that file with Create; every later
        ' section appends.
        Dim cr As New pelvaTec.Writer
        ' One reader variable is reused for every section, and each GetDr call assigns a new
        ' reader to it. In the branch-office blocks and the status check, an update or insert runs
        ' while the reader is still waiting to be written. Everywhere else the reader goes to
        ' WriteCSV right after it is opened.
        Dim dr As SqlDataReader
        ' str holds the select text for a summary or check. That text is then nested inside the
        ' update or insert that follows it. In the difference checks, str is overwritten with the
        ' finished insert statement just before it runs.
        Dim str As String
        ' sql holds the summary updates that wrap str as derived table b. Building them in a
        ' separate variable keeps the select text in str intact until the update around it has
        ' been assembled.
        Dim sql As String

        ' Every run uses this same file name, so the Create write below replaces the previous
        ' report.
        Dim fn As String = "DMCC_Recon_2_9_09012015.csv"

        ' Seeds one row per scheme label for m_type 1; the updates below only fill rows that
        ' already exist. Nothing in this method deletes earlier rows. A second run adds another
        ' set with the same keys, and each update then writes to every matching row.
        str = "insert into dbo.migration_summary (M_type,scheme) values (1,'SB'),(1,'KVP'),(1,'KVN'),(1,'NS8'),(1,'NS9'),(1,'PPF'),(1,'RD'),(1,'MIS'),(1,'N92'),(1,'TD'),(1,'SCS'),(1,'PPL'),(1,'RDL'),(1,'N87'),(1,'MUI'),(1,'SUI'),"
        ' Continues the m_type 1 seed list. With the first and last pieces it seeds 45 labels,
        ' RDL, PPL, MUI, SUI and TUI included. Every label the electronic dp select can produce
        ' from its added branches therefore has a row to land in.
        str += " (1,'C1'),(1,'C2'),(1,'C3'),(1,'C4'),(1,'C5'),(1,'C6'),(1,'C7'),(1,'C8'),(1,'CC'),(1,'DD'),(1,'DE'),(1,'DS'),(1,'FD'),(1,'IP'),(1,'MS'),(1,'N1'),(1,'N2'),(1,'N3'),(1,'ND'),(1,'NS'),(1,'S1'),(1,'S2'),(1,'SC'),(1,'SDS')"
        ' The leading comma joins this piece to the VALUES list of the previous one. The pieces
        ' must leave exactly one comma between row constructors, or the insert does not parse.
        str += " ,(1,'T1'),(1,'T2'),(1,'T3'),(1,'TUI'),(1,'SSA')"
        Churn.ExecQry(str, "Init", "1", 0)

        ' The grouped part gives one row per scheme_d among rows with a name. The added branches
        ' relabel subsets as RDL, PPL, MUI, SUI and TUI. Each added branch is an aggregate with no
        ' GROUP BY, so it returns one row even when nothing matches: count 0, and sum 0 through
        ' isnull. Both arms of their sign CASE give 0, so these rows always show 0 signatures; the
        ' column only keeps the union at four columns. Example: MIS rows with unpaid interest 120,
        ' -20 and 0 give MUI count 2 and sum 100. The 0 row fails the "> 0 or < 0" test, and so
        ' does a NULL. The lower-case 'rd' and 'ppf' match 'RD' and 'PPF' only under a
        ' case-insensitive collation.
        str = "select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou from   dp where man_ed = 'E'  and name_d is not null group by scheme_d union select 'RDL',count(dp.acctno),isnull(sum(unpdint_d),0),sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou from dp where man_ed = 'E'  and linkac_d is not null and scheme_d='rd' union select 'PPL', count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when "
        ' In the added branches the second column is a sum of unpaid interest, not of balance. It
        ' still sits under SP_Balance and is stored as sp_amount. So for RDL, PPL, MUI, SUI and
        ' TUI the stored amount is an interest total, while for plain schemes it is a balance
        ' total. These branches also skip the name_d test, so accounts with no name count toward
        ' them.
        str += "  sign_d > 0 then 0 else 0 end) as sp_Sign_cou from dp where man_ed = 'E'  and linkac_d is not null  and scheme_d='ppf' union  select 'MUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou  from dp where man_ed = 'E'  and (unpdint_d > 0 or unpdint_d<0) and  scheme_d = 'MIS'   union  select 'SUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou  from dp where man_ed = 'E'  and "
        ' UNION, not UNION ALL, merges the arms, so two rows collapse only when all four columns
        ' match. If dp itself holds a scheme_d such as 'MUI' or 'TUI', the result carries two rows
        ' with that label. The update below then joins one seeded row to two rows of b, and only
        ' one of them supplies the stored values; the statement does not fix which one.
        str += "  (unpdint_d > 0 or unpdint_d <0) and scheme_d = 'SCS'  union  select 'TUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end)  as sp_Sign_cou  from dp where man_ed = 'E'  and (unpdint_d > 0  or  unpdint_d <0) and   scheme_d = 'TD'   "

        ' The reader is opened on this text before the update reruns the same text on the server.
        ' The report section and the stored totals are therefore computed by two separate queries,
        ' and they agree only while dp does not change between them.
        dr = Churn.GetDr(str)

        ' FileMode.Create starts the report file, and every later section uses Append. This write
        ' must stay first, or whatever was written before it is replaced.
        cr.WriteCSV(dr, IO.FileMode.Create, "Summary - Sanchay Post", fn)

        ' The update reuses the select text verbatim as derived table b, so any edit to the select
        ' changes what is stored. The aliases Scheme, sp_count, sp_balance and sp_Sign_cou must
        ' keep their names. Only rows seeded above with the same scheme and m_type receive values.
        ' A scheme the select yields with no seeded row is not written, and a seeded scheme the
        ' select does not yield keeps what it held.
        sql = " update Migration_Summary set sp_count = b.sp_count, sp_amount = b.sp_balance , sp_sign = b.sp_Sign_cou  from  migration_summary a , "
        ' The select is embedded as a derived table, which is why it carries no ORDER BY. T-SQL
        ' rejects ORDER BY inside a derived table unless TOP is present, so adding one to str
        ' would stop this update from running.
        sql += " (" & str & " )"
        ' Rows were seeded with the number 1 and are matched here against the literal '1'. SQL
        ' Server converts one side to the other's type, so the match holds whether m_type is
        ' stored as a number or as text.
        sql += " b where a.scheme = b.scheme and a.m_type = '1'"
        Churn.ExecQry(sql, "ImportSummary", "1PA", 0)

        ' iy totals for m_type 1 come only from rows with a product. RDL and PPL totals on this
        ' side come from the grouped part, from rows whose scheme_i carries those labels. Only
        ' MUI, SUI and TUI are derived from unpaid interest here.
        str = "select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign from IY  where product is not null and Man_El='E' group by scheme_i union  select 'MUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou   from iy where Man_El='E'  and "
        ' In a UNION the column names come from the first arm only. The sp_Sign_cou alias in the
        ' added arms is ignored, and the fourth column is count_sign throughout; the update relies
        ' on that first-arm name. count(sp) skips rows whose sp is NULL, while sum(balance_i) does
        ' not. Example: three rows with balances 10, 20 and 30, one of them with a NULL sp, give
        ' count 2 and sum 60.
        str += " (unpdint_i > 0  or unpdint_i <0) and scheme_i = 'MIS'  UNION  select 'SUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou from iy where Man_El='E'  and (unpdint_i > 0 or unpdint_i < 0) and scheme_i = 'SCS' "
        ' The TUI arm reads TD accounts with non-zero unpaid interest. When none exist, its count
        ' and amount still come back as 0, so the seeded m_type 1 TUI row receives zeros rather
        ' than keeping what it held.
        str += " UNION  select 'TUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou from iy where Man_El='E'  and (unpdint_i > 0 or unpdint_i < 0) and scheme_i = 'TD'"

        dr = Churn.GetDr(str)

        ' Appending leaves the Sanchay Post summary in place, and this Finacle summary follows it
        ' directly in the file.
        cr.WriteCSV(dr, IO.FileMode.Append, "Summary - Finacle data (Post)", fn)

        ' Aliases count_electronic, balance_electronic and count_sign in the reused select must
        ' stay in step with the SET list.
        sql = "  update Migration_Summary set iy_count = b.count_electronic, iy_amount = b.balance_electronic , iy_sign = b.count_sign " & _
              " from  migration_summary a , "
        sql += " ( " & str & " )"
        sql += "   b where a.scheme = b.scheme and a.m_type = '1'"
        Churn.ExecQry(sql, "ImportSummary", "1PB", 0)


        ' M_type 2 holds branch-office totals, seeded for SB, SDS, RD, TD and SSA only. Totals the
        ' grouped queries below yield for any other scheme are not stored.
        Churn.ExecQry("insert into  dbo.migration_summary (M_type,scheme) values (2,'SB'),(2,'SDS'),(2,'RD'),(2,'TD'),(2,'SSA')", "Init", "1", 0)

        ' A dp row counts here when bo_d is not NULL, whatever name_d holds. Rows with no name are
        ' included, so this set is not a subset of the m_type 1 set.
        dr = Churn.GetDr("select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou " & _
                   " from dp where man_ed = 'E'  and bo_d is not null group by scheme_d ")
        ' This repeats the grouping of the reader above as literal text instead of reusing it, so
        ' the report section and the stored totals stay equal only while both copies are edited
        ' together.
        str = "update Migration_Summary set sp_count = b.sp_count, sp_amount = b.sp_balance , sp_sign = b.sp_Sign_cou   from   migration_summary  a , " & _
              "(select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou " & _
              " from dp where man_ed = 'E' and bo_d is not null group by scheme_d ) b where a.scheme = b.scheme and a.M_Type = '2'"
        ' Running this update before the section is written does not change the reader's rows. The
        ' update touches only Migration_Summary, while the reader reads dp.
        Churn.ExecQry(str, "ImportSummary", "2PA", 0)

        cr.WriteCSV(dr, IO.FileMode.Append, "BOwise Summary - Sanchay Post", fn)
        ' bo_i <> '' excludes both blank and NULL bo_i, because NULL <> '' is unknown. The dp side
        ' only tests for NULL, so a blank bo_d is still counted there.
        dr = Churn.GetDr("select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign " & _
                   " from iy where bo_i <> '' and Man_El='E' group by scheme_i order by scheme_i")
        ' The section is ordered by scheme_i. The update below repeats the grouping without that
        ' ORDER BY because it sits inside a derived table.
        cr.WriteCSV(dr, IO.FileMode.Append, "BOwise Summary - Finacle data (Post)", fn)
        ' Only M_Type 2 rows are touched. The m_type 1 iy totals written earlier stay as they
        ' were, because the WHERE clause fixes the type.
        str = "update Migration_Summary set iy_count = b.count_electronic, iy_amount = b.Balance_Electronic  , iy_sign = b.count_sign  " & _
              " from  migration_summary a , " & _
              "(select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign " & _
              " from iy where bo_i <> '' and Man_El='E' group by scheme_i ) b where a.scheme = b.scheme and a.M_Type = '2'"
        Churn.ExecQry(str, "ImportSummary", "2PB", 0)

        '--------------------------------------------------------------------------------------------------------------------Manual----------------------------------------------
        str = "insert into dbo.migration_summary (M_type,scheme) values (3,'SB'),(3,'KVP'),(3,'KVN'),(3,'NS8'),(3,'NS9'),(3,'PPF'),(3,'RD'),(3,'MIS'),(3,'N92'),(3,'TD'),(3,'SCS'),(3,'PPL'),(3,'RDL'),(3,'N87'),(3,'MUI'),(3,'SUI'),"
        ' Unlike the m_type 1 list, this one stops at T1, T2 and T3 and seeds neither TUI nor SSA,
        ' giving 43 labels in all. The TUI totals that the manual dp and iy selects produce are
        ' shown in the report but have no row to be stored in.
        str += " (3,'C1'),(3,'C2'),(3,'C3'),(3,'C4'),(3,'C5'),(3,'C6'),(3,'C7'),(3,'C8'),(3,'CC'),(3,'DD'),(3,'DE'),(3,'DS'),(3,'FD'),(3,'IP'),(3,'MS'),(3,'N1'),(3,'N2'),(3,'N3'),(3,'ND'),(3,'NS'),(3,'S1'),(3,'S2'),(3,'SC'),(3,'SDS')"
        str += " ,(3,'T1'),(3,'T2'),(3,'T3')"
        ' M_type 3 repeats the m_type 1 totals for manually entered rows (man_ed / Man_El 'M'). As
        ' before, only the labels seeded in this statement receive totals.
        Churn.ExecQry(str, "Init", "3", 0)

        ' Same shape as the electronic query with 'M'. The aliases must keep matching the update
        ' that wraps this text below.
        str = "select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou from dp where  man_ed = 'M'  and name_d is not null group by scheme_d union select 'RDL',count(dp.acctno),isnull(sum(unpdint_d),0),sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou from dp where man_ed = 'M'   and linkac_d is not null and scheme_d='rd' union select 'PPL', count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou from dp where man_ed = 'M'   and linkac_d is not null  and scheme_d='ppf' union  select 'MUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou  from dp where man_ed = 'M'   and (unpdint_d > 0 or unpdint_d < 0) and "
        ' The MIS, SCS and TD arms test man_ed 'M' and a non-zero unpaid interest. Each still
        ' returns one row with count 0 and amount 0 when no account matches, so the report always
        ' shows MUI, SUI and TUI lines.
        str += " scheme_d = 'MIS'   union  select 'SUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou  from dp where man_ed = 'M'   and (unpdint_d > 0 or unpdint_d < 0) and scheme_d = 'SCS' "
        str += " union  select 'TUI',count(dp.acctno),isnull(sum(unpdint_d),0), sum(case when sign_d > 0 then 0 else 0 end) as sp_Sign_cou  from dp where man_ed = 'M'   and (unpdint_d > 0 or unpdint_d < 0) and scheme_d = 'TD'"
        ' This reader serves only the report section. The update below reruns the same text from
        ' str on the server.
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Summary - MDE", fn)

        sql = " update Migration_Summary set sp_count = b.sp_count, sp_amount = b.sp_balance , sp_sign = b.sp_Sign_cou  from  migration_summary a , "
        ' The same str that fed the reader above is nested here as b, so the report and the stored
        ' m_type 3 totals come from one text.
        sql += " (" & str & " )"
        sql += " b where a.scheme = b.scheme and a.m_type = '3'"
        ' Only m_type 3 rows receive the manual dp totals. TUI is not seeded for this type, so the
        ' TUI row of b finds no partner and drops out of the join.
        Churn.ExecQry(sql, "ImportSummary", "1MA", 0)

        ' The manual iy query mirrors the electronic one with Man_El 'M'. Its first arm is grouped
        ' over rows with a product, then MUI, SUI and TUI come from unpaid interest. As before, it
        ' takes its column names from the first arm.
        str = "select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign from IY  where Man_El='M'  and product is not null group by scheme_i union  select 'MUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou   from iy where Man_El='M'  and "
        str += " (unpdint_i > 0 or unpdint_i < 0) and scheme_i = 'MIS'  UNION  select 'SUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou from iy where Man_El='M'  and (unpdint_i > 0 or unpdint_i <0) and scheme_i = 'SCS' "
        str += "  UNION  select 'TUI',count(sp),isnull(sum(unpdint_i),0), sum(case when sign_i > 0 then 0 else 0 end) as sp_Sign_cou from iy where Man_El='M'  and (unpdint_i > 0 or unpdint_i <0) and scheme_i = 'TD'"
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Summary - Finacle data (MDE)", fn)

        ' The manual iy totals go to iy_count, iy_amount and iy_sign of the m_type 3 rows. The
        ' dp-side columns set by the previous update are left as they are, because this SET list
        ' names only iy columns.
        sql = "  update Migration_Summary set iy_count = b.count_electronic, iy_amount = b.balance_electronic , iy_sign = b.count_sign " & _
              " from  migration_summary a , "
        sql += " ( " & str & " )"
        sql += "   b where a.scheme = b.scheme and a.m_type = '3'"
        Churn.ExecQry(sql, "ImportSummary", "1MB", 0)

        ' M_type 4 is the branch-office split of the manual rows, seeded for SB, RD, TD and SSA
        ' only.
        Churn.ExecQry("insert into  dbo.migration_summary (M_type,scheme) values (4,'SB'),(4,'RD'),(4,'TD'),(4,'SSA')", "Init", "4", 0)
        ' Unlike the m_type 3 manual summary, this set needs only a non-NULL bo_d and ignores
        ' name_d, so a manual row with no name still counts here.
        dr = Churn.GetDr("select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou " & _
                   " from dp where man_ed = 'M'   and bo_d is not null group by scheme_d ")
        str = "update Migration_Summary set sp_count = b.sp_count, sp_amount = b.sp_balance , sp_sign = b.sp_Sign_cou  " & _
              " from   migration_summary  a , " & _
              "(select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 " & _
              "else 0 end) as sp_Sign_cou  from dp where man_ed = 'M'  and bo_d is not null group by scheme_d ) b where a.scheme = b.scheme and a.M_Type = '4'"
        ' SDS is seeded for m_type 2 but not for m_type 4. A manual SDS total from this grouping
        ' therefore appears in the report but is not stored.
        Churn.ExecQry(str, "ImportSummary", "2MA", 0)


        cr.WriteCSV(dr, IO.FileMode.Append, "BOwise Summary - MDE", fn)
        ' As on the electronic side, bo_i <> '' drops blank and NULL branch codes, while the dp
        ' reader above keeps a blank bo_d. The two sides can differ in count for rows whose code
        ' is blank.
        dr = Churn.GetDr("select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign " & _
                   " from iy where bo_i <> '' and Man_El='M' group by scheme_i order by scheme_i")
        cr.WriteCSV(dr, IO.FileMode.Append, "BOwise Summary - Finacle data (MDE)", fn)

        str = "update Migration_Summary set iy_count = b.count_electronic, iy_amount = b.Balance_Electronic  , iy_sign = b.count_sign  " & _
              " from  migration_summary a , " & _
              "(select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign " & _
              " from iy where bo_i <> '' and Man_El='M' group by scheme_i ) b where a.scheme = b.scheme and a.M_Type = '4'"
        Churn.ExecQry(str, "ImportSummary", "2MB", 0)

        '----------------------------------------------------------------Discontinued-----------------------------------------------------------

        str = "insert into dbo.migration_summary (M_type,scheme) values "
        ' The discontinued seed list holds 26 labels: C1 to C8, the two-letter codes from CC to
        ' SC, and T1 to T3. Common schemes such as SB, RD, TD and PPF are absent, so discontinued
        ' totals for them appear in the report but are never stored.
        str += " (5,'C1'),(5,'C2'),(5,'C3'),(5,'C4'),(5,'C5'),(5,'C6'),(5,'C7'),(5,'C8'),(5,'CC'),(5,'DD'),(5,'DE'),(5,'DS'),(5,'FD'),(5,'IP'),(5,'MS'),(5,'N1'),(5,'N2'),(5,'N3'),(5,'ND'),(5,'NS'),(5,'S1'),(5,'S2'),(5,'SC')"
        str += " ,(5,'T1'),(5,'T2'),(5,'T3')"
        ' M_type 5 holds the discontinued set: dp rows with name_d NULL and iy rows with product
        ' NULL. Every other check requires name_d and product to be non-null, so a row can sit in
        ' this set or in an electronic or manual set, never in both.
        Churn.ExecQry(str, "Init", "3", 0)

        ' There is no man_ed filter here, so electronic and manual discontinued rows are summed
        ' together per scheme.
        str = "select scheme_d as Scheme,count(dp.acctno) as SP_Count,sum(balance_d) as SP_Balance, sum(case when sign_d > 0 then 1 else 0 end) as sp_Sign_cou from dp where  name_d is null group by scheme_d "
        ' With only name_d IS NULL as the filter, every dp row that lacks a name lands here,
        ' whatever its branch code or entry mode.
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Summary - Sanchay-Discontinue Schemes", fn)

        sql = " update Migration_Summary set sp_count = b.sp_count, sp_amount = b.sp_balance , sp_sign = b.sp_Sign_cou  from  migration_summary a , "
        ' Here str has a GROUP BY but no ORDER BY, so it nests as derived table b without change.
        sql += " (" & str & " )"
        sql += " b where a.scheme = b.scheme and a.m_type = '5'"
        Churn.ExecQry(sql, "ImportSummary", "1DS", 0)

        ' The iy side has no Man_El filter either. Every row whose product is NULL is grouped by
        ' scheme_i.
        str = "select scheme_i as Scheme,count(sp) as Count_Electronic,sum(balance_i) as Balance_Electronic, sum(case when sign_i > 0 then 1 else 0 end) as count_sign from IY  where product is null group by scheme_i "
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Summary - Finacle-Discontinue Schemes", fn)
        sql = "  update Migration_Summary set iy_count = b.count_electronic, iy_amount = b.balance_electronic , iy_sign = b.count_sign " & _
            " from  migration_summary a , "
        sql += " ( " & str & " )"
        sql += "   b where a.scheme = b.scheme and a.m_type = '5'"
        Churn.ExecQry(sql, "ImportSummary", "1MB", 0)

        ' ------------------------------------------------------------------------------------Difference-----------------------------------------------------------
        '1.Accounts exist in Finacle Data  but not in Sanchay Post / MDE 

        str = "select scheme_i,sp,'Sanchaypost' as remarks from (select scheme_i,sp  from iy where Man_El =  'E' and product is not null and  scheme_i not in ('RDL','PPL')"
        ' EXCEPT compares whole rows of scheme and key, drops duplicates, and treats two NULLs as
        ' equal. Example: iy rows (SB,'101') and (SB,'102') against dp row (SB,'101') leave only
        ' (SB,'102'). The dp key here is spd, not the acctno-plus-cc_d key that the field checks
        ' build later.
        str += " except select scheme_d,spd from dp where man_ed = 'E' and name_d is not null) a"
        ' iy rows labelled RDL or PPL are left out of the iy side only. The dp rows being
        ' subtracted are not filtered by scheme.
        str += " union select scheme_i,sp,'MDE' as remarks from (select scheme_i,sp  from iy where Man_El =  'M' and product is not null and  scheme_i not in ('RDL','PPL')"
        ' The remark label is added outside each EXCEPT, so the set difference runs on scheme and
        ' key alone. Adding it inside would require a matching third column on the dp side.
        str += " except select scheme_d,spd from dp where man_ed = 'M' and name_d is not null) a"
        ' The Disc arm pairs the two discontinued sets, iy rows with a NULL product against dp
        ' rows with a NULL name_d, with no entry-mode filter on either side.
        str += " union select scheme_i,sp,'Disc' as remarks from (select scheme_i,sp  from iy where product is  null "
        ' Each EXCEPT result is aliased a again. Reusing the alias is allowed because each one
        ' sits inside its own union arm.
        str += " except select scheme_d,spd from dp where  name_d is  null) a"
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Accounts exist in Finacle Data  but not in Sanchay Post / MDE ", fn)

        ' The stored copy uses the one-letter codes E, M and D in place of the report labels, and
        ' these codes go to ele_man. convert(varchar(20),sp) cuts any key longer than 20
        ' characters before it is stored.
        str = " select scheme_i, convert(varchar(20),sp) as sp, remarks from (select scheme_i,sp,'E' as remarks from (select scheme_i,sp " & _
        " from iy where Man_El =  'E'  and product is not null and  scheme_i not in ('RDL','PPL')" & _
        " except select scheme_d,spd from dp where man_ed = 'E'  and name_d is not null) a"

        str += " union select scheme_i,sp,'M' as remarks from (select scheme_i,sp  from iy where Man_El =  'M'  and product is not null and  scheme_i not in ('RDL','PPL')"
        str += " except select scheme_d,spd from dp where man_ed = 'M'  and name_d is not null) a"
        str += " union select scheme_i,sp,'D' as remarks from (select scheme_i,sp  from iy where  product is null "
        ' The closing ') a) a' ends both the last EXCEPT wrapper and the outer select that fixes
        ' the column order. Both aliases are a, which T-SQL allows at different nesting levels.
        str += " except select scheme_d,spd from dp where   name_d is null) a) a"

        ' The inner select carries no ORDER BY because T-SQL rejects ORDER BY in a derived table
        ' without TOP. That is why every check is built twice: once ordered for the report, once
        ' bare for the insert. The insert pairs "select '01' as r_rule,*" with its column list by
        ' position only. The inner columns must stay in the order scheme, key, group code to land
        ' in Scheme, acctno and ele_man.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,ele_man) " & _
          "select '01' as r_rule,* from (" & str & ") a"
        ' Rule 01 rows are added to Migration_Disc on each run. Nothing in this method clears
        ' earlier rows, so repeated runs store the same keys again.
        Churn.ExecQry(str, "ImportDisc", "1", 0)


        '2.Accounts exist in Sanchay Post / MDE but  not in Finacle Data 

        str = "select scheme_d,spd,'Sanchaypost' as remarks from (select scheme_d,spd  from dp where Man_Ed =  'E'  and name_d is not null"
        ' The reverse check subtracts all electronic iy rows that have a product, RDL and PPL
        ' included. The RDL and PPL exclusion of the first check has no counterpart here.
        str += " except select scheme_i,sp from iy where Man_El = 'E' and product is not null) a"
        str += " union select scheme_d,spd,'MDE' as remarks from (select scheme_d,spd  from dp where Man_Ed =  'M'  " & _
               "  and name_d is not null  except select scheme_i,sp from iy where Man_El = 'M'  and product is not null ) a"
        ' Disc again pairs the NULL-name dp rows with the NULL-product iy rows, ignoring entry
        ' mode.
        str += " union select scheme_d,spd,'Disc' as remarks from (select scheme_d,spd  from dp where name_d is null "
        str += " except select scheme_i,sp from iy where product is  null ) a"

        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Accounts exist in Sanchay Post / MDE but  not in Finacle Data ", fn)

        ' Same three groups with one-letter codes. The outer select fixes the order scheme, key,
        ' code that the insert below maps by position.
        str = "select scheme_d, convert(varchar(20),spd) as spd, remarks from (select scheme_d,spd,'E' as remarks from (select scheme_d,spd " & _
              " from dp where Man_Ed =  'E'  and name_d is not null" & _
              " except select scheme_i,sp from iy where Man_El = 'E' and product is not null) a"

        str += " union select scheme_d,spd,'M' as remarks from (select scheme_d,spd  from dp where Man_Ed =  'M'" & _
               " and name_d is not null  except select scheme_i,sp from iy where Man_El = 'M' and product is not null) a"
        ' This D arm subtracts the NULL-product iy rows from the NULL-name dp rows, the reverse
        ' direction of rule 01's D arm.
        str += " union select scheme_d,spd,'D' as remarks from (select scheme_d,spd  from dp where name_d is  null "
        str += " except select scheme_i,sp from iy where  product is  null) a) a"

        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,ele_man) " & _
              "select '02' as r_rule,* from (" & str & ") a"
        ' Stored under rule 02. Here the scheme and key come from the dp side, scheme_d and spd,
        ' with spd cut to at most 20 characters.
        Churn.ExecQry(str, "ImportDisc", "2", 0)

        '------------------------------------------------------------------------------------Balance-----------------------------------------------------------
        'Balance
        str = "select  scheme,acctno,sp_balance,Fin_balance,remarks from (select scheme_d as Scheme,sp as AcctNo,balance_d as SP_Balance,Balance_i as Fin_Balance, 'Sanchaypost' as remarks from (select scheme_d ,acctno,cc_d  ,balance_d  from dp where man_ed = 'E' and name_d is not null ) a,"
        ' The field checks pair rows on scheme plus a key built from cast(acctno as varchar) with
        ' cc_d appended, where an absent cc_d adds nothing. For example, acctno 1234567 with cc_d
        ' 'A' pairs with sp '1234567A', and with cc_d NULL it pairs with sp '1234567'. CAST to
        ' varchar with no length yields at most 30 characters. With <>, a NULL balance on either
        ' side gives unknown, so that pair is never listed.
        str += " (select scheme_i,sp ,balance_i from iy where man_el = 'E' and product is not null) b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and balance_d<>balance_i union "
        ' The MDE arm repeats the pairing with man_ed and Man_El 'M'. Pairing is a cross product
        ' filtered by scheme and key. If an iy key appears twice for one scheme, a dp account
        ' yields two lines, unless the two lines are identical and UNION merges them.
        str += "  select scheme_d as Scheme,sp as AcctNo,balance_d as SP_Balance,Balance_i as Fin_Balance, 'MDE' as remarks from (select scheme_d ,acctno,cc_d  ,balance_d  from dp  where man_ed = 'M' and name_d is not null ) a,"
        str += "  (select scheme_i,sp ,balance_i from iy where man_el = 'M' and product is not null) b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and  balance_d<>balance_i union "
        ' The Disc arm uses the same key rule on the discontinued sets, with no entry-mode filter.
        str += "  select scheme_d as Scheme,sp as AcctNo,balance_d as SP_Balance,Balance_i as Fin_Balance, 'Disc' as remarks from (select scheme_d ,acctno,cc_d  ,balance_d  from dp  where  name_d is  null ) a,"
        ' The reported AcctNo is the iy key sp, so it already carries any cc_d suffix; the dp
        ' acctno itself is not shown.
        str += "  (select scheme_i,sp ,balance_i from iy where product is  null) b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and  balance_d<>balance_i  ) a"

        dr = Churn.GetDr(str)

        ' insertCom receives the heading text and the same file name between two Append writes.
        ' Whatever it adds sits after the key-difference sections and before the Balances section.
        cr.insertCom("Differences to be reconciled between Sanchay Post / MDE & Finacle Electronic Data", fn)
        cr.WriteCSV(dr, IO.FileMode.Append, "Balances", fn)


        ' Same balance check with codes E, M and D. The inner order scheme, acctno, sp_balance,
        ' Fin_balance, remarks lands in Scheme, acctno, SP_Diff1, IY_Diff1, ele_man.
        str = "select  scheme,acctno,sp_balance,Fin_balance,remarks from (select scheme_d as Scheme,sp as AcctNo,balance_d as SP_Balance,Balance_i as Fin_Balance, 'E' as remarks from (select scheme_d ,acctno,cc_d  ,balance_d  from dp where man_ed = 'E' and name_d is not null) a, (select scheme_i,sp ,balance_i from iy where man_el = 'E' and Product is not null) b where scheme_d=scheme_i "
        str += "  and cast(acctno as varchar)+isnull(cc_d,'')=sp and balance_d<>balance_i union "
        str += " select scheme_d as Scheme,sp as AcctNo,balance_d as SP_Balance,Balance_i as Fin_Balance, 'M' as remarks from (select scheme_d ,acctno,cc_d  ,balance_d  "
        str += "  from dp where man_ed = 'M' and Name_D is not null ) a, (select scheme_i,sp ,balance_i from iy where man_el = 'M' and Product is not null) b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and balance_d<>balance_i "
        str += "   union  select scheme_d as Scheme,sp as AcctNo,balance_d as SP_Balance,Balance_i as Fin_Balance, 'D' as remarks from (select scheme_d ,acctno,cc_d  ,balance_d   " & _
                "from dp where  Name_D is  null ) a," & _
                "  (select scheme_i,sp ,balance_i from iy where  Product is  null) b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and balance_d<>balance_i ) a"

        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man ) " & _
                   "select '03' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "3", 0)

        'Signature
        str = "select scheme,acctno,sp_sign,fin_sign,remarks from  (select scheme_d as Scheme,sp as AcctNo,sign_d  as SP_Sign,sign_i as Fin_Sign, 'Sanchaypost' as remarks  from  (select scheme_d,acctno,cc_d,sign_d from DP where man_ed ='E' and Name_D is not null ) b ,(select scheme_i,sp ,   (case when sign_i > 0 then 1 else 0 end) as sign_i from IY where "
        ' sign_i is first turned into 1 when above zero and 0 otherwise, NULL included, while
        ' sign_d is compared as it stands. Example: sign_i 7 becomes 1 and matches a sign_d of 1.
        ' A sign_d of 2 never matches any iy row. A NULL sign_i becomes 0 and matches sign_d 0.
        str += "  man_el = 'E'and Product is not null) a   where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and sign_d<>sign_i union   select scheme_d as Scheme,sp as AcctNo,sign_d  as SP_Sign,sign_i as Fin_Sign, 'MDE' as remarks from (select scheme_d,acctno,cc_d,sign_d from DP   where man_ed ='M' and Name_D is not null) b ,(select scheme_i,sp , "
        ' A NULL sign_d gives unknown under <> and is never listed. A NULL sign_i behaves
        ' differently, because it has already become 0.
        str += "  (case when sign_i > 0 then 1 else 0 end) as sign_i from IY where man_el = 'M' and Product is not null) a   where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp  and sign_d<>sign_i  union "
        ' Disc pairs use the same 0-or-1 mapping of sign_i. A discontinued account whose iy sign
        ' is NULL therefore matches a dp sign of 0.
        str += "    select scheme_d as Scheme,sp as AcctNo,sign_d  as SP_Sign,sign_i as Fin_Sign, 'Disc' as remarks from (select scheme_d,acctno,cc_d,sign_d from DP   where  Name_D is  null) b ,(select scheme_i,sp , "
        ' This report text ends with ORDER BY scheme, acctno, remarks. That is legal only because
        ' the text runs on its own and is not nested.
        str += "  (case when sign_i > 0 then 1 else 0 end) as sign_i from IY where  Product is  null) a   where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp  and sign_d<>sign_i  ) a order by scheme,acctno,remarks"
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Signature", fn)

        str = "select scheme,acctno,sp_sign,fin_sign,remarks from  (select scheme_d as Scheme,sp as AcctNo,sign_d  as SP_Sign,sign_i as Fin_Sign, 'E' as remarks from (select scheme_d,acctno,cc_d,sign_d from DP where man_ed ='E' and name_d is not null) b ,(select scheme_i,sp ,   (case when sign_i > 0 then 1 else 0 end) as sign_i from IY "
        str += "  where man_el = 'E'and product is not null) a   where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and sign_d<>sign_i union   select scheme_d as Scheme,sp as AcctNo,sign_d  as SP_Sign,sign_i as Fin_Sign, 'M' as remarks from (select scheme_d,acctno,cc_d,sign_d from DP where"
        str += "     man_ed ='M'and name_d is not null) b ,(select scheme_i,sp ,  (case when sign_i > 0 then 1 else 0 end) as sign_i from IY where man_el = 'M' and product is not null) a   where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp   and sign_d<>sign_i    union "
        str += "    select scheme_d as Scheme,sp as AcctNo,sign_d  as SP_Sign,sign_i as Fin_Sign, 'D' as remarks from (select scheme_d,acctno,cc_d,sign_d from DP where    name_d is  null) b ,(select scheme_i,sp ,  (case when sign_i > 0 then 1 else 0 end) as sign_i from IY where  product is  null) a   where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp   and sign_d<>sign_i   ) a  "

        ' SP_Diff1 receives sign_d, and IY_Diff1 receives the 0 or 1 derived from sign_i, not the
        ' raw iy value.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man ) " & _
                  "select '04' as r_rule,* from (" & str & ") a  "

        Churn.ExecQry(str, "ImportDisc", "4", 0)

        'Unpaid Interest
        str = "select scheme,acctno,sp_opendt,sp_unpaidint,Fin_unpaidint,remarks  from  " & _
              "(select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,unpdint_d as SP_UnpaidInt,unpdint_i as Fin_UnpaidInt,  'Sanchaypost' as remarks " & _
              "from (select scheme_d,acctno,opendt_d,cc_d, unpdint_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
              " (select scheme_i, sp, unpdint_i from iy where Man_El = 'E' and product is not null) b" & _
              " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp  and " & _
              "  isnull(unpdint_i,0)<>isnull(unpdint_d,0) and scheme_d in ('SCS','MIS') union " & _
              " select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,unpdint_d as SP_UnpaidInt,unpdint_i as Fin_UnpaidInt, " & _
              " 'MDE' as remarks from (select scheme_d,acctno,opendt_d,cc_d, unpdint_d from dp where man_ed = 'M' and name_d is not null ) a, (select scheme_i, sp, unpdint_i from iy where Man_El = 'M' and product is not null and product is not null) b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp " & _
              " and  isnull(unpdint_i,0)<>isnull(unpdint_d,0) and scheme_d in ('SCS','MIS')) a"
        ' isnull treats missing interest as 0 on both sides: NULL against 0 is not listed, NULL
        ' against 15 is. Only SCS and MIS accounts are checked.
        dr = Churn.GetDr(str)
        ' From this check on, only the electronic and manual groups are compared and there is no
        ' discontinued arm. Every row stored from rule 05 onward has ele_man E or M.
        cr.WriteCSV(dr, IO.FileMode.Append, "Unpaid Interest", fn)

        str = " select scheme,acctno,sp_opendt,sp_unpaidint,Fin_unpaidint,remarks  from  " & _
              "(select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,unpdint_d as SP_UnpaidInt,unpdint_i as Fin_UnpaidInt,  'E' as remarks " & _
              "from (select scheme_d,acctno,opendt_d,cc_d, unpdint_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
              "  (select scheme_i, sp, unpdint_i from iy where Man_El = 'E' and product is not null) b" & _
              " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp  and " & _
              "  isnull(unpdint_i,0)<>isnull(unpdint_d,0) and scheme_d in ('SCS','MIS') union " & _
              " select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,unpdint_d as SP_UnpaidInt,unpdint_i as Fin_UnpaidInt, " & _
              " 'M' as remarks from (select scheme_d,acctno,opendt_d,cc_d, unpdint_d from dp where man_ed = 'M' and name_d is not null ) a, (select scheme_i, sp, unpdint_i from iy where Man_El = 'M' and product is not null and product is not null) b where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp " & _
              " and  isnull(unpdint_i,0)<>isnull(unpdint_d,0) and scheme_d in ('SCS','MIS')) a"
        ' By position, the open date lands in SP_Diff1, the dp interest in IY_Diff1 and the iy
        ' interest in SP_Diff2.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,SP_Diff2,ele_man ) " & _
                  "select '05' as r_rule,* from (" & str & ") a  "
        Churn.ExecQry(str, "ImportDisc", "5", 0)

        'Openingdate
        str = "select scheme, acctno,sp_opendt,fin_opendt,remarks from  (select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,opendt_i as Fin_OpenDt,'Sanchaypost' as remarks from "
        ' Open dates are compared with <>, so a NULL date on either side is never listed.
        str += "   (select scheme_d, acctno,cc_d, opendt_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,(select scheme_i, sp, opendt_i from iy where Man_El = 'E' and product is not null) b where  scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and opendt_d<>OpenDt_i  union "
        ' As in the other field checks, a line needs equal schemes and an iy sp equal to acctno
        ' plus cc_d. An account missing on either side produces no line here; it can only show up
        ' under rules 01 and 02.
        str += "    select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,opendt_i as Fin_OpenDt,'MDE' as remarks from  (select scheme_d, acctno,cc_d, opendt_d from dp where man_ed = 'M' and name_d is not null ) a,(select scheme_i, sp, opendt_i from iy where Man_El = 'M' and product is not null and product is not null) b where "
        str += "   scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and opendt_d<>OpenDt_i ) a"
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Open Date", fn)
        str = "select scheme, acctno,sp_opendt,fin_opendt,remarks from  (select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,opendt_i as Fin_OpenDt,'E' as remarks from "
        str += "   (select scheme_d, acctno,cc_d, opendt_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,(select scheme_i, sp, opendt_i from iy where Man_El = 'E' and product is not null) b where  scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and opendt_d<>OpenDt_i  union "
        str += "     select scheme_i as Scheme,sp as AcctNo,opendt_d as SP_OpenDt,opendt_i as Fin_OpenDt,'M' as remarks from  (select scheme_d, acctno,cc_d, opendt_d from dp where man_ed = 'M' and name_d is not null ) a,(select scheme_i, sp, opendt_i from iy where Man_El = 'M' and product is not null and product is not null) b where "
        str += "    scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and opendt_d<>OpenDt_i ) a"

        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
                    "select '06' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "6", 0)

        'NameofDepositors
        str = "select scheme,acctno,sp_name,fin_name,remarks from  (select scheme_i as Scheme,sp as AcctNo,name_d AS SP_Name,name_i AS Fin_Name, 'Sanchaypost' as remarks from  (select scheme_d, acctno,cc_d,name_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,"
        ' char(39), the apostrophe, is stripped from name_d only. "X'Y" on dp equals "XY" on iy,
        ' but an apostrophe kept in name_i still differs. Trailing spaces do not count, because
        ' SQL Server pads the shorter string before = or <>. A NULL name_i is never listed.
        str += " (select scheme_i,sp, name_i from  iy where Man_El = 'E' and product is not null) b  where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(name_d,char(39),'')<>name_i  union "
        str += "  select scheme_i as Scheme,sp as AcctNo,name_d AS SP_Name,name_i AS Fin_Name,'MDE' as remarks from  (select scheme_d, acctno,cc_d,name_d from dp where man_ed = 'M' and name_d is not null ) a,"
        ' The report keeps the raw name_d, apostrophe included. A listed pair may therefore look
        ' alike apart from an apostrophe in name_d, yet differ in some other character or in an
        ' apostrophe on the iy side.
        str += "  (select scheme_i,sp, name_i from  iy where Man_El = 'M' and product is not null and product is not null) b  where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(name_d,char(39),'')<>name_i ) a  order by scheme,acctno, remarks"
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Name of Depositor", fn)

        str = "select scheme,acctno,sp_name,fin_name,remarks from  (select scheme_i as Scheme,sp as AcctNo,name_d AS SP_Name,name_i AS Fin_Name, 'E' as remarks from  (select scheme_d, acctno,cc_d,name_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,"
        str += "  (select scheme_i,sp, name_i from  iy where Man_El = 'E' and product is not null) b  where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(name_d,char(39),'')<>name_i  union "
        str += "  select scheme_i as Scheme,sp as AcctNo,name_d AS SP_Name,name_i AS Fin_Name,'M' as remarks from  (select scheme_d, acctno,cc_d,name_d from dp where man_ed = 'M' and name_d is not null ) a,"
        str += "  (select scheme_i,sp, name_i from  iy where Man_El = 'M' and product is not null and product is not null) b  where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(name_d,char(39),'')<>name_i ) a   "

        ' SP_Diff1 receives the raw name_d, not the apostrophe-free form used in the compare.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
                 "select '07' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "7", 0)

        'Address
        str = "select scheme, acctno,sp_address,fin_address,sp_length, l_length,remarks from  (select scheme_i as Scheme,sp as AcctNo,addrs_d as SP_Address,addrs_i as Fin_Address,len(ltrim(rtrim(addrs_d))) as   SP_Length,len(rtrim(addrs_i)) as L_Length,'Sanchaypost' as remarks from   (select scheme_d, acctno, cc_d, addrs_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,   (select scheme_i, SP, addrs_i from  iy where Man_El = 'E' and product is not null ) b where scheme_d=scheme_i and "
        ' Both addresses lose apostrophes and every space before the compare, so "12, Main Rd"
        ' equals "12,Main Rd". The lengths are for the reader only. SP_Length trims both ends
        ' while L_Length trims only the right, and LEN ignores trailing spaces anyway, so leading
        ' spaces on the iy side still count toward L_Length.
        str += "    cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(rtrim(ltrim(replace(addrs_d,char(39),''))),' ','')<>   replace(replace(addrs_i,char(39),''),' ','')   union   select scheme_i as Scheme,sp as AcctNo,addrs_d as SP_Address,addrs_i as Fin_Address,len(ltrim(rtrim(addrs_d))) as   SP_Length,len(rtrim(addrs_i)) as L_Length,'MDE' as remarks from "
        str += "    (select scheme_d, acctno, cc_d, addrs_d from dp where man_ed = 'M' and name_d is not null ) a,   (select scheme_i, SP, addrs_i from  iy where Man_El = 'M' and product is not null and product is not null ) b where scheme_d=scheme_i and "
        ' Example: dp ' 4 Hill Rd ' and iy '4 Hill Rd' both reduce to '4HillRd' and are not
        ' listed. dp '4 Hill Road' against iy '4 Hill Rd' is listed with SP_Length 11 and L_Length
        ' 9. REPLACE on a NULL address gives NULL, so a NULL on either side is never listed.
        str += "    cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(rtrim(ltrim(replace(addrs_d,char(39),''))),' ','')<>   replace(replace(addrs_i,char(39),''),' ','') ) a    order by scheme,acctno,remarks "
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Address", fn)
        ' The stored copy keeps the first 50 characters of each address, while the lengths stay
        ' full. The columns land in SP_Diff1, IY_Diff1, SP_Diff2 and IY_Diff2 in that order.
        str = "select scheme, acctno,left(sp_address,50) as sp_address,left(fin_address,50) as fin_address,sp_length, l_length,remarks from  (select scheme_i as Scheme,sp as AcctNo,addrs_d as SP_Address,addrs_i as Fin_Address,len(ltrim(rtrim(addrs_d))) as   SP_Length,len(rtrim(addrs_i)) as L_Length,'E' as remarks from   (select scheme_d, acctno, cc_d, addrs_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,   (select scheme_i, SP, addrs_i from  iy where Man_El = 'E' and product is not null ) b where scheme_d=scheme_i and "
        ' left(...,50) shortens only the selected addresses; the compare in WHERE still runs on
        ' the full text. Two addresses that differ only after character 50 are therefore stored
        ' with values that look equal.
        str += " cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(rtrim(ltrim(replace(addrs_d,char(39),''))),' ','')<>   replace(replace(addrs_i,char(39),''),' ','')   union   select scheme_i as Scheme,sp as AcctNo,addrs_d as SP_Address,addrs_i as Fin_Address,len(ltrim(rtrim(addrs_d))) as   SP_Length,len(rtrim(addrs_i)) as L_Length,'M' as remarks from "
        str += " (select scheme_d, acctno, cc_d, addrs_d from dp where man_ed = 'M' and name_d is not null ) a,   (select scheme_i, SP, addrs_i from  iy where Man_El = 'M' and product is not null and product is not null ) b where scheme_d=scheme_i and "
        str += " cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(rtrim(ltrim(replace(addrs_d,char(39),''))),' ','')<>   replace(replace(addrs_i,char(39),''),' ','') ) a    "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,SP_Diff2,IY_Diff2,ele_man) " & _
                           "select '08' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "8", 0)

        'Pin
        str = "select scheme_i as Scheme,sp as AcctNo,pin_d as SP_PIN,pin_i as Fin_PIN,'Sanchaypost' as remarks from " & _
               " (select scheme_d, acctno, cc_d, pin_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
               " (select scheme_i, SP, pin_i from  iy where Man_El = 'E' and product is not null ) b" & _
               " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and pin_d<>pin_i   union " & _
               " select scheme_i as Scheme,sp as AcctNo,pin_d as SP_PIN,pin_i as Fin_PIN,'MDE' as remarks from " & _
               " (select scheme_d, acctno, cc_d, pin_d from dp where man_ed = 'M' and name_d is not null ) a," & _
               " (select scheme_i, SP, pin_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
               "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and pin_d<>pin_i  order by scheme,acctno,remarks"
        ' PIN, PAN, job card, holders, unused and stopped cheques and history all use a plain <>
        ' on the paired row. A NULL on either side never shows up in these sections.
        dr = Churn.GetDr(str)
        ' When PINs are stored as text, values that differ only by trailing spaces are not listed,
        ' since SQL Server pads the shorter string before comparing.
        cr.WriteCSV(dr, IO.FileMode.Append, "Pin", fn)

        str = "select scheme_i as Scheme,sp as AcctNo,pin_d as SP_PIN,pin_i as Fin_PIN,'E' as remarks from " & _
              " (select scheme_d, acctno, cc_d, pin_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
              " (select scheme_i, SP, pin_i from  iy where Man_El = 'E' and product is not null ) b" & _
              " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and pin_d<>pin_i   union " & _
              " select scheme_i as Scheme,sp as AcctNo,pin_d as SP_PIN,pin_i as Fin_PIN,'M' as remarks from " & _
              " (select scheme_d, acctno, cc_d, pin_d from dp where man_ed = 'M' and name_d is not null ) a," & _
              " (select scheme_i, SP, pin_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
              "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and pin_d<>pin_i  "

        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
                "select '09' as r_rule,* from (" & str & ") a  "
        Churn.ExecQry(str, "ImportDisc", "9", 0)

        'PAN / UIDAI
        str = " select scheme_i as Scheme,sp as AcctNo,pan_d as SP_pan,pan_i as Fin_pan,'Sanchaypost' as remarks from " & _
              " (select scheme_d, acctno, cc_d, pan_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
              " (select scheme_i, SP, pan_i from  iy where Man_El = 'E' and product is not null ) b" & _
              " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and pan_d<>pan_i   union " & _
              " select scheme_i as Scheme,sp as AcctNo,pan_d as SP_pan,pan_i as Fin_pan,'MDE' as remarks from " & _
              " (select scheme_d, acctno, cc_d, pan_d from dp where man_ed = 'M' and name_d is not null ) a," & _
              " (select scheme_i, SP, pan_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
              "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and pan_d<>pan_i  order by scheme,acctno,remarks"
        dr = Churn.GetDr(str)
        ' PAN values get no trimming or character stripping. Upper-case and lower-case forms match
        ' only under a case-insensitive collation.
        cr.WriteCSV(dr, IO.FileMode.Append, "PAN / UIDAI", fn)

        str = " select scheme_i as Scheme,sp as AcctNo,pan_d as SP_pan,pan_i as Fin_pan,'E' as remarks from " & _
              " (select scheme_d, acctno, cc_d, pan_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
              " (select scheme_i, SP, pan_i from  iy where Man_El = 'E' and product is not null ) b" & _
              " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and pan_d<>pan_i   union " & _
              " select scheme_i as Scheme,sp as AcctNo,pan_d as SP_pan,pan_i as Fin_pan,'M' as remarks from " & _
              " (select scheme_d, acctno, cc_d, pan_d from dp where man_ed = 'M' and name_d is not null ) a," & _
              " (select scheme_i, SP, pan_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
              "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and pan_d<>pan_i  "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
"select '10' as r_rule,* from (" & str & ") a"
        Churn.ExecQry(str, "ImportDisc", "10", 0)

        'Job Card
        str = "  select scheme_i as Scheme,sp as AcctNo,jc_d as SP_jc,jc_i as Fin_jc,'Sanchaypost' as remarks from " & _
                " (select scheme_d, acctno, cc_d, jc_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
                " (select scheme_i, SP, jc_i from  iy where Man_El = 'E' and product is not null ) b" & _
                " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and jc_d<>jc_i   union " & _
                " select scheme_i as Scheme,sp as AcctNo,jc_d as SP_jc,jc_i as Fin_jc,'MDE' as remarks from " & _
                " (select scheme_d, acctno, cc_d, jc_d from dp where man_ed = 'M' and name_d is not null ) a," & _
                " (select scheme_i, SP, jc_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
                "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and jc_d<>jc_i  order by scheme,acctno,remarks"
        dr = Churn.GetDr(str)
        ' Job card values, like PINs and PANs, are compared without stripping spaces or
        ' punctuation, so any inner space or punctuation difference is listed.
        cr.WriteCSV(dr, IO.FileMode.Append, "Job Card", fn)

        str = " select scheme_i as Scheme,sp as AcctNo,jc_d as SP_jc,jc_i as Fin_jc,'E' as remarks from " & _
        " (select scheme_d, acctno, cc_d, jc_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
        " (select scheme_i, SP, jc_i from  iy where Man_El = 'E' and product is not null ) b" & _
        " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and jc_d<>jc_i   union " & _
        " select scheme_i as Scheme,sp as AcctNo,jc_d as SP_jc,jc_i as Fin_jc,'M' as remarks from " & _
        " (select scheme_d, acctno, cc_d, jc_d from dp where man_ed = 'M' and name_d is not null ) a," & _
        " (select scheme_i, SP, jc_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
        "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and jc_d<>jc_i  "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
        "select '11' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "11", 0)

        'MOD          
        str = " select scheme, acctno,accounttype,sp_mode,fin_mode,remarks  from " & _
             " (select scheme_i as Scheme,sp as AcctNo,actype_d as AccountType,mode_d as SP_Mode,mode_i as Fin_Mode,'Sanchaypost' as remarks from " & _
             " (select scheme_d, acctno, cc_d, mode_d,ACTYPE_D  from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a," & _
             " (select scheme_i, SP, mode_i from  iy where Man_El = 'E' and product is not null ) b  " & _
             " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and left(mode_d,1)<>left(mode_i,1) and  " & _
             " a.actype_d<>'SD' and mode_d<>'H' " & _
             " union  select scheme_i as Scheme,sp as AcctNo,actype_d as AccountType,mode_d as SP_Mode,mode_i as Fin_Mode,'MDE' as remarks from  " & _
             " (select scheme_d, acctno, cc_d, mode_d,ACTYPE_D  from dp where man_ed = 'M' and name_d is not null ) a,  " & _
             " (select scheme_i, SP, mode_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
             " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and left(mode_d,1)<>left(mode_i,1) and " & _
             " a.actype_d<>'SD' and mode_d<>'H' ) a order by scheme,acctno, remarks  "
        ' Only the first character of each mode is compared, so any two modes starting with the
        ' same letter count as equal. Rows with actype_d 'SD' or mode_d 'H' are never listed, and
        ' a NULL mode on either side is not listed either.
        dr = Churn.GetDr(str)
        ' Example: dp 'J' against iy 'JOINT' matches on 'J', while dp 'S' against iy 'J' is
        ' listed. A NULL actype_d also fails its <> 'SD' test, so such rows are dropped along with
        ' the SD ones.
        cr.WriteCSV(dr, IO.FileMode.Append, "Mode of Operation", fn)

        str = "  select scheme, acctno,accounttype,sp_mode,fin_mode,remarks  from " & _
             " (select scheme_i as Scheme,sp as AcctNo,actype_d as AccountType,mode_d as SP_Mode,mode_i as Fin_Mode,'E' as remarks from " & _
             " (select scheme_d, acctno, cc_d, mode_d,ACTYPE_D  from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a," & _
             " (select scheme_i, SP, mode_i from  iy where Man_El = 'E' and product is not null ) b  " & _
             " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and left(mode_d,1)<>left(mode_i,1) and  " & _
             " a.actype_d<>'SD' and mode_d<>'H' " & _
             " union  select scheme_i as Scheme,sp as AcctNo,actype_d as AccountType,mode_d as SP_Mode,mode_i as Fin_Mode,'M' as remarks from  " & _
             " (select scheme_d, acctno, cc_d, mode_d,ACTYPE_D  from dp where man_ed = 'M' and name_d is not null ) a,  " & _
             " (select scheme_i, SP, mode_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
             " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and left(mode_d,1)<>left(mode_i,1) and " & _
             " a.actype_d<>'SD' and mode_d<>'H' ) a  "
        ' By position, the account type lands in SP_Diff1, the dp mode in IY_Diff1 and the iy mode
        ' in sp_diff2.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,sp_diff2,ele_man) " & _
        "select '12' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "12", 0)

        'No. of Holders
        str = "  select scheme_i as Scheme,sp as AcctNo,hold_d as SP_holder,hold_i as Fin_holder,'Sanchaypost' as remarks from " & _
              " (select scheme_d, acctno, cc_d, hold_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
              " (select scheme_i, SP, hold_i from  iy where Man_El = 'E' and product is not null ) b" & _
              " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and hold_d<>hold_i   union " & _
              " select scheme_i as Scheme,sp as AcctNo,hold_d as SP_holder,hold_i as Fin_holder,'MDE' as remarks from " & _
              " (select scheme_d, acctno, cc_d, hold_d from dp where man_ed = 'M' and name_d is not null ) a," & _
              " (select scheme_i, SP, hold_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
              "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and hold_d<>hold_i  order by scheme,acctno,remarks"
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "No. of Holders", fn)
        str = "  select scheme_i as Scheme,sp as AcctNo,hold_d as SP_holder,hold_i as Fin_holder,'E' as remarks from " & _
              " (select scheme_d, acctno, cc_d, hold_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
              " (select scheme_i, SP, hold_i from  iy where Man_El = 'E' and product is not null ) b" & _
              " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and hold_d<>hold_i   union " & _
              " select scheme_i as Scheme,sp as AcctNo,hold_d as SP_holder,hold_i as Fin_holder,'M' as remarks from " & _
              " (select scheme_d, acctno, cc_d, hold_d from dp where man_ed = 'M' and name_d is not null ) a," & _
              " (select scheme_i, SP, hold_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
              "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and hold_d<>hold_i  "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
                 "select '13' as r_rule,* from (" & str & " ) a "
        ' Rule 13 closes the run of plain-compare checks that began with PIN. The nomination
        ' checks below use a prefix compare instead.
        Churn.ExecQry(str, "ImportDisc", "13", 0)

        'Nomination Regn.
        str = " select scheme, acctno, sp_nomnumber, fin_nomnum, remarks from " & _
              " (select scheme_i as Scheme,sp as AcctNo,NomNo_D as SP_NomNumber,NomNo_I as Fin_NomNum, 'Sanchaypost' as remarks from " & _
              " (select scheme_d, acctno, cc_d, cast(nomno_d as varchar) as NomNo_D from dp where man_ed = 'E'  and NomNo_D is not null ) a, " & _
              " (select scheme_i, SP, nomno_i from  iy where man_el = 'E' ) b where " & _
              " scheme_d=scheme_i  and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((NomNo_d is not null and " & _
              " nomno_i is  null)or nomno_d <>left(Nomno_i,len(nomno_d)) ) union" & _
              " select scheme_i as Scheme,sp as AcctNo,NomNo_D as SP_NomNumber,NomNo_I as Fin_NomNum, 'MDE' as remarks from " & _
              " (select scheme_d, acctno, cc_d, cast(nomno_d as varchar) as NomNo_D from dp where man_ed = 'M'  and NomNo_D is not null ) a, " & _
              " (select scheme_i, SP, nomno_i from  iy where man_el = 'M' ) b where " & _
              " scheme_d=scheme_i  and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((NomNo_d is not null and " & _
              " nomno_i is  null) or nomno_d <>left(Nomno_i,len(nomno_d)) ) ) a  " & _
              " order by scheme,acctno,remarks "
        ' nomno_d is cast to text and compared with the same number of leading characters of
        ' nomno_i. For example, '45' against '45B' counts as equal, while '45' against '4' is
        ' listed. A NULL nomno_i is listed through the first test; rows with NULL nomno_d are
        ' filtered out earlier.
        dr = Churn.GetDr(str)
        ' These two nomination checks filter the dp side on a non-NULL nomination value and the iy
        ' side on entry mode only. name_d and product are not tested, so accounts from the
        ' discontinued sets can show up here under Sanchaypost or MDE.
        cr.WriteCSV(dr, IO.FileMode.Append, "Nomination Regn.", fn)

        str = " select scheme, acctno, sp_nomnumber, fin_nomnum, remarks from " & _
              " (select scheme_i as Scheme,sp as AcctNo,NomNo_D as SP_NomNumber,NomNo_I as Fin_NomNum, 'E' as remarks from " & _
              " (select scheme_d, acctno, cc_d, cast(nomno_d as varchar) as NomNo_D from dp where man_ed = 'E'  and NomNo_D is not null ) a, " & _
              " (select scheme_i, SP, nomno_i from  iy where man_el = 'E' ) b where " & _
              " scheme_d=scheme_i  and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((NomNo_d is not null and " & _
              " nomno_i is  null)or nomno_d <>left(Nomno_i,len(nomno_d)) ) union" & _
              " select scheme_i as Scheme,sp as AcctNo,NomNo_D as SP_NomNumber,NomNo_I as Fin_NomNum, 'M' as remarks from " & _
              " (select scheme_d, acctno, cc_d, cast(nomno_d as varchar) as NomNo_D from dp where man_ed = 'M'  and NomNo_D is not null ) a, " & _
              " (select scheme_i, SP, nomno_i from  iy where man_el = 'M' ) b where " & _
              " scheme_d=scheme_i  and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((NomNo_d is not null and " & _
              " nomno_i is  null) or nomno_d <>left(Nomno_i,len(nomno_d)) ) ) a   "
        ' cast(nomno_d as varchar) has no length, so it yields up to 30 characters. That text, not
        ' the original value, is what the report shows and what SP_Diff1 receives.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
         "select '14' as r_rule,* from (" & str & " ) a "
        Churn.ExecQry(str, "ImportDisc", "14", 0)

        'Nomination Count
        str = " select scheme, acctno, sp_nomnumber, fin_nomnum, remarks from  (select scheme_i as Scheme,sp as AcctNo,Nomcnt_D as SP_NomNumber,Nomcnt_I as Fin_NomNum, 'Sanchaypost' as remarks from  (select scheme_d, acctno, cc_d, cast(Nomcnt_d as varchar) as Nomcnt_D from dp where man_ed = 'E'  and Nomcnt_D is not null ) a,  (select scheme_i, SP, Nomcnt_i from  iy where man_el = 'E' ) b where "
        ' Inside the dp subquery, the test Nomcnt_D IS NOT NULL refers to the raw column. The cast
        ' alias with the same name only becomes visible to the outer query.
        str += " scheme_d=scheme_i   and Nomcnt_D > 0  and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((Nomcnt_d is not null and  Nomcnt_i is  null)or Nomcnt_d <>left(Nomcnt_i,len(Nomcnt_d)) ) union select scheme_i as Scheme,sp as AcctNo,Nomcnt_D as SP_NomNumber,Nomcnt_I as Fin_NomNum, 'MDE' as remarks from  (select scheme_d, acctno, cc_d, cast(Nomcnt_d as varchar) as Nomcnt_D from dp where man_ed = 'M'  and Nomcnt_D is not null ) a,  (select scheme_i, SP, Nomcnt_i from  iy where man_el = 'M' ) b where "
        ' Example: dp count 2 against iy 2 matches, and 2 against 3 is listed. 3 against a NULL iy
        ' count is listed through the IS NULL test. A dp count of 0 is skipped by the > 0 test.
        str += " scheme_d=scheme_i   and Nomcnt_D > 0  and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((Nomcnt_d is not null and  Nomcnt_i is  null) or Nomcnt_d <>left(Nomcnt_i,len(Nomcnt_d)) ) ) a   order by scheme,acctno,remarks "
        ' Counts are compared the same prefix way. A dp count of 1 against an iy count of 12
        ' counts as equal, because left('12',1) is '1'. Only dp counts above zero are checked; the
        ' varchar cast is converted back to a number for the > 0 test.
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Nomination Count", fn)

        ' The stored copy applies the same > 0 filter and prefix test as the report, so both lists
        ' hold the same accounts.
        str = " select scheme, acctno, sp_nomnumber, fin_nomnum, remarks from  (select scheme_i as Scheme,sp as AcctNo,Nomcnt_D as  SP_NomNumber,Nomcnt_I as Fin_NomNum, 'E' as remarks from  (select scheme_d, acctno, cc_d, cast(Nomcnt_d as varchar) as "
        str += "  Nomcnt_D from dp where man_ed = 'E'  and Nomcnt_D is not null ) a,  (select scheme_i, SP, Nomcnt_i from  iy where  man_el = 'E' ) b where  scheme_d=scheme_i and Nomcnt_D > 0 and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((Nomcnt_d is not null and  "
        str += "  Nomcnt_i is  null)or Nomcnt_d <>left(Nomcnt_i,len(Nomcnt_d)) ) union select scheme_i as Scheme,sp as AcctNo,Nomcnt_D as  SP_NomNumber,Nomcnt_I as Fin_NomNum, 'M' as remarks from  (select scheme_d, acctno, cc_d, cast(Nomcnt_d as varchar) as "
        str += "  Nomcnt_D from dp where man_ed = 'M'  and Nomcnt_D is not null ) a,  (select scheme_i, SP, Nomcnt_i from  iy where  man_el = 'M' ) b where  scheme_d=scheme_i  and Nomcnt_D > 0 and cast(acctno as varchar)+isnull(cc_d,'')=sp and ((Nomcnt_d is not null and  "
        str += "  Nomcnt_i is  null) or Nomcnt_d <>left(Nomcnt_i,len(Nomcnt_d)) ) ) a   "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
              "select '15' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "15", 0)

        'Status
        str = "select scheme, acctno,sp_status,fin_status,remarks from (select scheme_i as Scheme,sp as AcctNo,status_d as SP_Status,status_i as Fin_Status, 'Sanchaypost' as remarks  from  (select scheme_d, acctno, cc_d, status_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,"
        ' The 'y' and 's' literals are lower case, so upper-case status values match them only
        ' under a case-insensitive collation.
        str += " (select scheme_i, SP, status_i from  iy where Man_El = 'E' and product is not null ) b  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and status_d<>case status_i when 'y' then 's' else 'o' end and status_d='s' union "
        str += " select scheme_i as Scheme,sp as AcctNo,status_d as SP_Status,status_i as Fin_Status, 'MDE' as remarks  from  (select scheme_d, acctno, cc_d, status_d from dp where man_ed = 'M' and name_d is not null ) a,   (select scheme_i, SP, status_i from  iy where Man_El = 'M' and product is not null and product is not null ) b"
        str += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and status_d<>case status_i when 'y' then 's' else 'o' end and status_d='s' ) a order by Scheme, AcctNo,remarks "
        ' status_i 'y' becomes 's', and anything else, NULL included, becomes 'o'. Only dp rows
        ' with status_d 's' are listed, so a row shows up when dp says 's' and iy is not 'y'.
        ' Other dp statuses never appear in this section.
        dr = Churn.GetDr(str)
        str = " select scheme, acctno,sp_status,fin_status,remarks from (select scheme_i as Scheme,sp as AcctNo,status_d as SP_Status,status_i as Fin_Status, 'E' as remarks  from  (select scheme_d, acctno, cc_d, status_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,"
        str += " (select scheme_i, SP, status_i from  iy where Man_El = 'E' and product is not null ) b  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and status_d<>case status_i when 'y' then 's' else 'o' end and status_d='s' union "
        str += " select scheme_i as Scheme,sp as AcctNo,status_d as SP_Status,status_i as Fin_Status, 'M' as remarks  from  (select scheme_d, acctno, cc_d, status_d from dp where man_ed = 'M' and name_d is not null ) a,   (select scheme_i, SP, status_i from  iy where Man_El = 'M' and product is not null and product is not null ) b"
        str += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and status_d<>case status_i when 'y' then 's' else 'o' end and status_d='s' ) a "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
               "select '16' as r_rule,* from (" & str & " ) a "
        Churn.ExecQry(str, "ImportDisc", "16", 0)
        ' This report section is written after the insert for the same check has run, using the
        ' reader opened before it.
        cr.WriteCSV(dr, IO.FileMode.Append, "Account Status", fn)

        'Pledge Status
        str = "select scheme,acctno,sp_pledged,fin_pledged,remarks from (select scheme_i as Scheme,sp as AcctNo,pledge_d as SP_Pledged,pledge_i as Fin_Pledged, 'Sanchaypost' as remarks from " & _
              "(select scheme_d, acctno, cc_d, pledge_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a," & _
              " (select scheme_i, SP, pledge_i from  iy where Man_El = 'E' and product is not null ) b   where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case pledge_d when 1 then 'Y' else 'N'  " & _
              " end <> pledge_i and scheme_d in ('KVP','NSC','TD') and pledge_d is not null " & _
              " union  select scheme_i as Scheme,sp as AcctNo,pledge_d as SP_Pledged,pledge_i as Fin_Pledged, 'MDE' as remarks from " & _
              " (select scheme_d, acctno, cc_d, pledge_d from dp where man_ed = 'M' and name_d is not null ) a," & _
              " (select scheme_i, SP, pledge_i from  iy where Man_El = 'M' and product is not null and product is not null ) b   where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case pledge_d when 1 then 'Y' else 'N'" & _
              " end <> pledge_i and scheme_d in ('KVP','NSC','TD') and pledge_d is not null ) a order by scheme,acctno,remarks "
        ' pledge_d 1 becomes 'Y' and any other non-null value 'N'. Rows with NULL pledge_d are
        ' skipped, and only KVP, NSC and TD accounts are checked.
        dr = Churn.GetDr(str)
        ' Example: pledge_d 1 against pledge_i 'Y' matches, and pledge_d 0 against 'Y' is listed.
        ' pledge_d 1 against a NULL pledge_i is not listed, since the <> gives unknown.
        cr.WriteCSV(dr, IO.FileMode.Append, "Pledge Status", fn)

        str = "select scheme,acctno,sp_pledged,fin_pledged,remarks from (select scheme_i as Scheme,sp as AcctNo,pledge_d as SP_Pledged,pledge_i as Fin_Pledged, 'E' as remarks from " & _
              "(select scheme_d, acctno, cc_d, pledge_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a," & _
              " (select scheme_i, SP, pledge_i from  iy where Man_El = 'E' and product is not null ) b   where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case pledge_d when 1 then 'Y' else 'N'  " & _
              " end <> pledge_i and scheme_d in ('KVP','NSC','TD') and pledge_d is not null " & _
              " union  select scheme_i as Scheme,sp as AcctNo,pledge_d as SP_Pledged,pledge_i as Fin_Pledged, 'M' as remarks from " & _
              " (select scheme_d, acctno, cc_d, pledge_d from dp where man_ed = 'M' and name_d is not null ) a," & _
              " (select scheme_i, SP, pledge_i from  iy where Man_El = 'M' and product is not null and product is not null ) b   where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case pledge_d when 1 then 'Y' else 'N'" & _
              " end <> pledge_i and scheme_d in ('KVP','NSC','TD') and pledge_d is not null ) a  "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
               "select '17' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "17", 0)

        'Unused Cheques
        str = " select scheme_i as Scheme,sp as AcctNo,unchq_d as SP_UnusedCheques,unchq_i as Fin_UnusedCheques,'Sanchaypost' as remarks from " & _
              " (select scheme_d, acctno, cc_d, unchq_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
              " (select scheme_i, SP, unchq_i from  iy where Man_El = 'E' and product is not null ) b" & _
              " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and unchq_d<>unchq_i   union " & _
              " select scheme_i as Scheme,sp as AcctNo,unchq_d as SP_UnusedCheques,unchq_i as Fin_UnusedCheques,'MDE' as remarks from " & _
              " (select scheme_d, acctno, cc_d, unchq_d from dp where man_ed = 'M' and name_d is not null ) a," & _
              " (select scheme_i, SP, unchq_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
              "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and unchq_d<>unchq_i  order by scheme,acctno,remarks"
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Unused Cheques", fn)

        str = " select scheme_i as Scheme,sp as AcctNo,unchq_d as SP_UnusedCheques,unchq_i as Fin_UnusedCheques,'E' as remarks from " & _
              " (select scheme_d, acctno, cc_d, unchq_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
              " (select scheme_i, SP, unchq_i from  iy where Man_El = 'E' and product is not null ) b" & _
              " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and unchq_d<>unchq_i   union " & _
              " select scheme_i as Scheme,sp as AcctNo,unchq_d as SP_UnusedCheques,unchq_i as Fin_UnusedCheques,'M' as remarks from " & _
              " (select scheme_d, acctno, cc_d, unchq_d from dp where man_ed = 'M' and name_d is not null ) a," & _
              " (select scheme_i, SP, unchq_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
              "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and unchq_d<>unchq_i  "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
       "select '18' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "18", 0)

        'Stopped Cheques
        str = " select scheme_i as Scheme,sp as AcctNo,stchq_d as SP_StoppedCheques,stchq_i as Fin_StoppedCheques,'Sanchaypost' as remarks from " & _
              " (select scheme_d, acctno, cc_d, stchq_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
              " (select scheme_i, SP, stchq_i from  iy where Man_El = 'E' and product is not null ) b" & _
              " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and stchq_d<>stchq_i   union " & _
              " select scheme_i as Scheme,sp as AcctNo,stchq_d as SP_StoppedCheques,stchq_i as Fin_StoppedCheques,'MDE' as remarks from " & _
              " (select scheme_d, acctno, cc_d, stchq_d from dp where man_ed = 'M' and name_d is not null ) a," & _
              " (select scheme_i, SP, stchq_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
              "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and stchq_d<>stchq_i  order by scheme,acctno,remarks"
        ' Stopped cheques are compared exactly like unused cheques; the two checks differ only in
        ' their column pair and rule code.
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Stopped Cheques", fn)

        str = " select scheme_i as Scheme,sp as AcctNo,stchq_d as SP_StoppedCheques,stchq_i as Fin_StoppedCheques,'E' as remarks from " & _
              " (select scheme_d, acctno, cc_d, stchq_d from dp where man_ed = 'E' and name_d is not null and name_d is not null ) a,  " & _
              " (select scheme_i, SP, stchq_i from  iy where Man_El = 'E' and product is not null ) b" & _
              " where scheme_d=scheme_i and  cast(acctno as varchar)+isnull(cc_d,'')=sp and stchq_d<>stchq_i   union " & _
              " select scheme_i as Scheme,sp as AcctNo,stchq_d as SP_StoppedCheques,stchq_i as Fin_StoppedCheques,'M' as remarks from " & _
              " (select scheme_d, acctno, cc_d, stchq_d from dp where man_ed = 'M' and name_d is not null ) a," & _
              " (select scheme_i, SP, stchq_i from  iy where Man_El = 'M' and product is not null and product is not null ) b " & _
              "  where scheme_d=scheme_i and   cast(acctno as varchar)+isnull(cc_d,'')=sp and stchq_d<>stchq_i  "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
              "select '19' as r_rule,* from (" & str & " ) a "
        Churn.ExecQry(str, "ImportDisc", "19", 0)

        'Discontinue
        str = "select scheme,acctno,sp_discontinued,fin_discontinued,dlt_d,dlt_i,remarks from (select scheme_i as Scheme,sp as AcctNo,discont_d as SP_Discontinued,discont_i as Fin_Discontinued,dlt_d,dlt_i, 'Sanchaypost' as remarks from (select scheme_d,acctno,discont_d,dlt_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,"
        ' Example: dp acctno 5001 with cc_d 'B' pairs only with an sp of '5001'. An iy row keyed
        ' '5001B' is not compared here, though the balance check would pair it.
        str += " (select scheme_i,sp,discont_i,dlt_i  from post.dbo.iy where Man_El = 'E' and product is not null) b    where scheme_d=scheme_i and cast(acctno as varchar)=sp and discont_i<>discont_d and discont_d is not null union select scheme_i as Scheme,sp as AcctNo,discont_d as SP_Discontinued,discont_i as Fin_Discontinued,dlt_d,dlt_i, "
        ' The explicit test excludes a NULL discont_d, and a NULL discont_i makes <> unknown, so a
        ' NULL on either side is never listed.
        str += " 'MDE' as remarks from (select scheme_d,acctno,discont_d,dlt_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,(select scheme_i,sp,discont_i,dlt_i  from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b    "
        str += " where scheme_d=scheme_i and cast(acctno as varchar)=sp and discont_i<>discont_d and discont_d is not null ) a order by scheme,acctno, remarks"

        ' This key leaves out cc_d, so only an sp equal to the bare account number pairs up. From
        ' here on, iy is read as post.dbo.iy, a three-part name that always targets the database
        ' named post, whichever database the connection is using.
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Discontinued Accounts", fn)

        str = "select scheme,acctno,sp_discontinued,fin_discontinued,dlt_d,dlt_i,remarks from (select scheme_i as Scheme,sp as AcctNo,discont_d as SP_Discontinued,discont_i as Fin_Discontinued,dlt_d,dlt_i, 'E' as remarks from (select scheme_d,acctno,discont_d,dlt_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,"
        str += " (select scheme_i,sp,discont_i,dlt_i  from post.dbo.iy where Man_El = 'E' and product is not null) b    where scheme_d=scheme_i and cast(acctno as varchar)=sp and discont_i<>discont_d and discont_d is not null union select scheme_i as Scheme,sp as AcctNo,discont_d as SP_Discontinued,discont_i as Fin_Discontinued,dlt_d,dlt_i, "
        str += " 'M' as remarks from (select scheme_d,acctno,discont_d,dlt_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,(select scheme_i,sp,discont_i,dlt_i  from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b    "
        str += " where scheme_d=scheme_i and cast(acctno as varchar)=sp and discont_i<>discont_d and discont_d is not null ) a "

        ' dlt_d and dlt_i ride along for the reader and are stored in SP_Diff2 and IY_Diff2.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,SP_Diff2,IY_Diff2,ele_man) " & _
                 "select '20' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "20", 0)

        'SI Acctno 
        Churn.ExecQry("update IY set linkac_i='Y' where scheme_i='RD' and siac_i='Y'", "CompareRecon", "RD-SI", 0)

        ' The update just above marks RD rows with siac_i 'Y' as linked, and this method does not
        ' undo that change. It writes to IY in the connection's current database, while this check
        ' reads post.dbo.iy. The marked rows drop out here only when both names refer to the same
        ' table.
        str = "select scheme_i as Scheme,sp as AcctNo,siac_d as SP_SI_Acctno,SIac_i as Fin_SI_Acctno,'Sanchaypost' as remarks  from (select scheme_d,acctno,cc_d,siac_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,(select scheme_i,sp,discont_i,siac_i,LinkAC_I   from post.dbo.iy where Man_El = 'E' and product is not null) b    "
        ' An account is listed when dp holds a siac_d and LinkAC_I is exactly the empty string. A
        ' NULL LinkAC_I fails the = '' test and is not listed.
        str += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and siac_d is not null and LinkAC_I='' union select scheme_i as Scheme,sp as AcctNo,siac_d as SP_SI_Acctno,SIac_i as Fin_SI_Acctno,'MDE' as remarks  from (select scheme_d,acctno,cc_d,siac_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,"
        ' Example: dp siac_d '7788' paired with a LinkAC_I of '' is listed; paired with LinkAC_I
        ' 'Y' or NULL, it is not.
        str += " (select scheme_i,sp,discont_i,siac_i,LinkAC_I   from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and siac_d is not null and LinkAC_I='' order by scheme,acctno,remarks"
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "SI Accounts", fn)

        ' The stored copy carries the same LinkAC_I test, so it also depends on the marking update
        ' that ran before the report query.
        str = "select scheme_i as Scheme,sp as AcctNo,siac_d as SP_SI_Acctno,SIac_i as Fin_SI_Acctno,'E' as remarks  from (select scheme_d,acctno,cc_d,siac_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,(select scheme_i,sp,discont_i,siac_i,LinkAC_I   from post.dbo.iy where Man_El = 'E' and product is not null) b    "
        str += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and siac_d is not null and LinkAC_I='' union select scheme_i as Scheme,sp as AcctNo,siac_d as SP_SI_Acctno,SIac_i as Fin_SI_Acctno,'M' as remarks  from (select scheme_d,acctno,cc_d,siac_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,"
        str += " (select scheme_i,sp,discont_i,siac_i,LinkAC_I   from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and siac_d is not null and LinkAC_I='' "

        ' The dp SI account lands in SP_Diff1 and the iy one in IY_Diff1.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
                "select '21' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "21", 0)

        'History Transactions 
        str = "select scheme_i as Scheme,sp as AcctNo,hist_d as SP_HistoryTrans,Hist_i as Fin_HistoryTrans,'Sanchaypost' as remarks from (select scheme_d,acctno,cc_d,hist_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,(select scheme_i,sp,hist_i  from post.dbo.iy where Man_El = 'E' and product is not null) b    "
        str += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and hist_d<>Hist_i union select scheme_i as Scheme,sp as AcctNo,hist_d as SP_HistoryTrans,Hist_i as Fin_HistoryTrans,'MDE' as remarks from (select scheme_d,acctno,cc_d,hist_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,"
        str += " (select scheme_i,sp,hist_i  from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b    where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and hist_d<>Hist_i order by scheme,acctno,remarks"
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "History Transactions", fn)

        str = "select scheme_i as Scheme,sp as AcctNo,hist_d as SP_HistoryTrans,Hist_i as Fin_HistoryTrans,'E' as remarks from (select scheme_d,acctno,cc_d,hist_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,(select scheme_i,sp,hist_i  from post.dbo.iy where Man_El = 'E' and product is not null) b    "
        str += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and hist_d<>Hist_i union select scheme_i as Scheme,sp as AcctNo,hist_d as SP_HistoryTrans,Hist_i as Fin_HistoryTrans,'M' as remarks from (select scheme_d,acctno,cc_d,hist_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,"
        str += " (select scheme_i,sp,hist_i  from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b    where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and hist_d<>Hist_i "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
               "select '22' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "22", 0)

        'Agent ID
        str = "select scheme_i, SP, sp_agentid, fin_agentid,remarks from (select scheme_i,sp,agentid_d as SP_AgentID,agentid_i as Fin_AgentID,'Sanchaypost' as remarks  from (select scheme_d,acctno,cc_d,agentid_d from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,"
        ' The nine REPLACE calls strip '/', '-', '[', ']', space, '(', ')', '=' and '.' from
        ' agentid_d only. Example: dp 'AG-12/3 (X)' becomes 'AG123X' and matches iy 'AG123X',
        ' while an iy value 'AG-123X' would still be listed.
        str += " (select scheme_i,sp,agentid_i  from post.dbo.iy where Man_El = 'E' and product is not null) b    where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(replace(replace(replace(replace(replace(replace(replace(replace(agentid_d,'/',''),'-',''),'[',''),']',''),' ',''),'(',''),')',''),'=',''),'.','')<>agentid_i "
        ' agentid_i<>'' skips blank and NULL iy agent IDs. An account with an agent on dp and none
        ' on iy is therefore never listed.
        str += " and agentid_i<>'' union select scheme_i,sp,agentid_d as SP_AgentID,agentid_i as Fin_AgentID,'MDE' as remarks  from (select scheme_d,acctno,cc_d,agentid_d from dbo.dp where man_ed = 'M' and name_d is not null) a,(select scheme_i,sp,agentid_i  from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b    "
        str += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(replace(replace(replace(replace(replace(replace(replace(replace(agentid_d,'/',''),'-',''),'[',''),']',''),' ',''),'(',''),')',''),'=',''),'.','')<>agentid_i and agentid_i<>'' ) a order by scheme_i,sp,remarks "
        dr = Churn.GetDr(str)
        ' This section names its first two columns scheme_i and SP rather than Scheme and AcctNo.
        ' The stored copy maps by position, so the names do not affect it.
        cr.WriteCSV(dr, IO.FileMode.Append, "Agent ID", fn)

        ' The stored copy strips the same nine characters and keeps the blank test, so it holds
        ' exactly the accounts the Agent ID section shows.
        str = "select scheme_i, SP, sp_agentid, fin_agentid,remarks from (select scheme_i,sp,agentid_d as SP_AgentID,agentid_i as Fin_AgentID,'E' as remarks  from (select scheme_d,acctno,cc_d,agentid_d from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,"
        str += " (select scheme_i,sp,agentid_i  from post.dbo.iy where Man_El = 'E' and product is not null) b    where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(replace(replace(replace(replace(replace(replace(replace(replace(agentid_d,'/',''),'-',''),'[',''),']',''),' ',''),'(',''),')',''),'=',''),'.','')<>agentid_i "
        str += " and agentid_i<>'' union select scheme_i,sp,agentid_d as SP_AgentID,agentid_i as Fin_AgentID,'M' as remarks  from (select scheme_d,acctno,cc_d,agentid_d from dbo.dp where man_ed = 'M' and name_d is not null) a,(select scheme_i,sp,agentid_i  from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b    "
        str += " where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and replace(replace(replace(replace(replace(replace(replace(replace(replace(agentid_d,'/',''),'-',''),'[',''),']',''),' ',''),'(',''),')',''),'=',''),'.','')<>agentid_i and agentid_i<>'' ) a "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,IY_Diff1,ele_man) " & _
                   "select '23' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "23", 0)

        'PPF MiD
        str = "select scheme,loanaccount,remark1,remarks from (select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remark1,'Sanchaypost' as remarks from " & _
              " (select scheme_d,acctno,LinkAc_D   from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a" & _
              " where scheme_d='PPF' and linkac_d is not null and cast(acctno as varchar) not in (select sp  from iy where product='LNPPF' and Man_El ='E') union" & _
              " select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remark1,'MDE' as remarks from " & _
              " (select scheme_d,acctno,LinkAc_D   from dbo.dp where man_ed = 'M' and name_d is not null) a" & _
              " where scheme_d='PPF' and linkac_d is not null and cast(acctno as varchar) not in (select sp  from iy where product='LNPPF' and Man_El ='M') ) a order by LoanAccount ,remarks"


        ' A dp PPF row with linkac_d set is listed when its bare account number is not among the
        ' iy sp values for product LNPPF. Under NOT IN, a single NULL sp in that subquery makes
        ' the test unknown for every row, and the section comes out empty.
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "PPF Loan A/c not Migrated in Finacle", fn)

        str = "select scheme,loanaccount,remark1,remarks from (select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remark1,'E' as remarks from " & _
              " (select scheme_d,acctno,LinkAc_D   from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a" & _
              " where scheme_d='PPF' and linkac_d is not null and cast(acctno as varchar) not in (select sp  from iy where product='LNPPF' and Man_El ='E') union" & _
              " select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remark1,'M' as remarks from " & _
              " (select scheme_d,acctno,LinkAc_D   from dbo.dp where man_ed = 'M' and name_d is not null) a" & _
              " where scheme_d='PPF' and linkac_d is not null and cast(acctno as varchar) not in (select sp  from iy where product='LNPPF' and Man_El ='M') ) a "
        ' The fixed 'Not Migrated' text is what lands in SP_Diff1.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,ele_man) " & _
             "select '24' as r_rule,* from (" & str & " ) a "
        ' The insert names five targets, and the select supplies '24' plus four columns.
        ' LoanAccount, the dp acctno, lands in acctno.
        Churn.ExecQry(str, "ImportDisc", "24", 0)

        'RD Mid
        str = "select scheme, loanaccount,remarks1, remarks from (select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remarks1,'Sanchaypost' as remarks from " & _
             "(select scheme_d,acctno,LinkAc_D   from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a " & _
             "where scheme_d='RD' and linkac_d is not null and cast(acctno as varchar) not in " & _
             " (select sp  from iy where product='LARD' and Man_El ='E') union " & _
             "select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remarks1,'MDE' as remarks from " & _
             "(select scheme_d,acctno,LinkAc_D   from dbo.dp where man_ed = 'M' and name_d is not null) a " & _
             "where scheme_d='RD' and linkac_d is not null and cast(acctno as varchar) not in " & _
             " (select sp  from iy where product='LARD' and Man_El ='M') ) a order by loanaccount, remarks"

        ' Same rule for RD loans against product LARD, including the NOT IN behaviour on a NULL
        ' sp.
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "RD Loan A/c  not Migrated in Finacle", fn)

        str = "select scheme, loanaccount,remarks1, remarks from (select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remarks1,'E' as remarks from " & _
            "(select scheme_d,acctno,LinkAc_D   from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a " & _
            "where scheme_d='RD' and linkac_d is not null and cast(acctno as varchar) not in " & _
            " (select sp  from iy where product='LARD' and Man_El ='E') union " & _
            "select scheme_d as Scheme,AcctNo as LoanAccount,'Not Migrated' as remarks1,'M' as remarks from " & _
            "(select scheme_d,acctno,LinkAc_D   from dbo.dp where man_ed = 'M' and name_d is not null) a " & _
            "where scheme_d='RD' and linkac_d is not null and cast(acctno as varchar) not in " & _
            " (select sp  from iy where product='LARD' and Man_El ='M') ) a "

        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,ele_man) " & _
            "select '25' as r_rule,* from (" & str & ") a "
        ' RD loans use the same positional layout as rule 24, with the fixed 'Not Migrated' text
        ' in SP_Diff1.
        Churn.ExecQry(str, "ImportDisc", "25", 0)

        ' The nested CASE returns the absolute value of balance_i: -250 gives 250, 0 gives 0 and
        ' 300 gives 300. So a loan held as a debit compares against a positive unpaid figure. A
        ' NULL balance falls to the ELSE, stays NULL and is never listed. These rows pair on
        ' b.acctno = a.sp alone, with no cc_d and no scheme test.
        str = "select  Acctno , UnpdInt_D ,balance_i ,remarks    from  (select acctno, unpdint_d , balance_i,'Sanchaypost' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0   else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LARD' and Man_El ='E') a,"
        ' The RD arms of dp here have no name_d test, while the PPF version below requires a name.
        ' An unnamed RD account with a link can therefore appear in this check.
        str += " (select acctno, unpdint_d from dbo.DP where Scheme_D = 'RD'and LinkAc_D is not null and man_ed ='E') b where b.acctno = a.sp  and a.balance_i <> b.UnpdInt_D  union  select acctno, unpdint_d , balance_i,'MDE' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0  "
        ' Example: an iy LARD balance of -400 becomes 400 and matches a dp unpdint_d of 400, while
        ' a dp value of 380 is listed with both figures. The M arm uses the same absolute value.
        str += " else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LARD' and Man_El ='M') a, (select acctno, unpdint_d from dbo.DP where Scheme_D = 'RD'and LinkAc_D is not null and man_ed ='M') b where b.acctno = a.sp  and a.balance_i <> b.UnpdInt_D ) a order by acctno,remarks"

        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "RDL Balance Difference", fn)

        str = "select  Acctno , UnpdInt_D ,balance_i ,remarks    from  (select acctno, unpdint_d , balance_i,'E' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0   else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LARD' and Man_El ='E') a,"
        str += " (select acctno, unpdint_d from dbo.DP where Scheme_D = 'RD'and LinkAc_D is not null and man_ed ='E') b where b.acctno = a.sp  and a.balance_i <> b.UnpdInt_D  union  select acctno, unpdint_d , balance_i,'M' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0  "
        str += " else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LARD' and Man_El ='M') a, (select acctno, unpdint_d from dbo.DP where Scheme_D = 'RD'and LinkAc_D is not null and man_ed ='M') b where b.acctno = a.sp  and a.balance_i <> b.UnpdInt_D ) a "

        ' The scheme is the fixed 'RDL', placed ahead of the inner columns, so the inner select
        ' begins at acctno.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,iy_diff1,ele_man) " & _
       "select '28' as r_rule, 'RDL' as scheme, * from (" & str & " ) a "


        ' With 'RDL' between the rule code and *, six values fill six targets: rule, fixed scheme,
        ' acctno, unpdint_d, absolute balance and the E or M code.
        Churn.ExecQry(str, "ImportDisc", "28", 0)


        ' PPF loan rows are compared against the same absolute loan balance. The insert below
        ' fixes the scheme as 'PPL'.
        str = " select  acctno, UnpdInt_D,balance_i ,remarks   from  (select acctno, unpdint_d , balance_i,'Sanchaypost' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0   else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LNPPF' and Man_El = 'E' and product is not null) a,"
        ' Unlike the RDL check, both PPF arms require a non-NULL name_d on the dp side.
        str += " (select acctno, unpdint_d from dbo.DP where Scheme_D = 'PPF'and LinkAc_D is not null and man_ed = 'E' and name_d is not null and name_d is not null) b  where b.acctno = a.sp and a.balance_i <> b.UnpdInt_D   union  select acctno, unpdint_d , balance_i,'MDE' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0  "
        str += " else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LNPPF' and Man_El = 'M' and product is not null and product is not null) a, (select acctno, unpdint_d from dbo.DP where Scheme_D = 'PPF'and LinkAc_D is not null and man_ed = 'M' and name_d is not null) b  where b.acctno = a.sp and a.balance_i <> b.UnpdInt_D  ) a  order by acctno, remarks"

        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "PPL Balance Difference", fn)


        str = "  select  acctno, UnpdInt_D,balance_i ,remarks   from  (select acctno, unpdint_d , balance_i,'E' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0   else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LNPPF' and Man_El = 'E' and product is not null) a,"
        str += "  (select acctno, unpdint_d from dbo.DP where Scheme_D = 'PPF'and LinkAc_D is not null and man_ed = 'E' and name_d is not null and name_d is not null) b  where b.acctno = a.sp and a.balance_i <> b.UnpdInt_D   union  select acctno, unpdint_d , balance_i,'M' as remarks from (select SP, (case when balance_i <= 0 then (case when balance_i = 0 then 0  "
        str += "  else Balance_I * -1 end) else Balance_I end)  as balance_i  from post.dbo.iy where Product = 'LNPPF' and Man_El = 'M' and product is not null and product is not null) a, (select acctno, unpdint_d from dbo.DP where Scheme_D = 'PPF'and LinkAc_D is not null and man_ed = 'M' and name_d is not null) b  where b.acctno = a.sp and a.balance_i <> b.UnpdInt_D  ) a  "


        ' As with rule 28, the literal 'PPL' sits before *, so the inner select's first column,
        ' acctno, fills acctno.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,iy_diff1,ele_man) " & _
        "select '29' as r_rule, 'PPL' as scheme, * from(" & str & " ) a "
        Churn.ExecQry(str, "ImportDisc", "29", 0)

        ' DLT uses a plain <> after excluding the literal on the iy side, so a NULL on either side
        ' is never listed.
        str = "select scheme,acctno,sp_dlt,fin_dlt ,remarks from  (select scheme_i as Scheme,sp as AcctNo,dlt_d as SP_DLT,dlt_i as Fin_DLT,'Sanchaypost' as remarks from (select scheme_d,acctno,cc_d,dlt_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,"
        ' The literal '01/01/1900' reads as the same date under day-first and month-first
        ' settings, so when dlt_i is a date type the exclusion does not depend on the session date
        ' format. Rows whose iy DLT equals that date are skipped whatever dp holds.
        str += "  (select scheme_i,sp,dlt_i  from post.dbo.iy where Man_El = 'E' and product is not null) b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and dlt_d<>dlt_i and dlt_i<>'01/01/1900'  union  select scheme_i as Scheme,sp as AcctNo,dlt_d as SP_DLT,dlt_i as Fin_DLT,'MDE' as remarks from "
        str += "  (select scheme_d,acctno,cc_d,dlt_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,(select scheme_i,sp,dlt_i  from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and dlt_d<>dlt_i and dlt_i<>'01/01/1900'  ) a order by scheme,acctno,remarks"
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "DLT", fn)

        ' The stored copy keeps the same date exclusion. dp dates go to SP_Diff1 and iy dates to
        ' iy_diff1.
        str = "select scheme,acctno,sp_dlt,fin_dlt ,remarks from  (select scheme_i as Scheme,sp as AcctNo,dlt_d as SP_DLT,dlt_i as Fin_DLT,'E' as remarks from (select scheme_d,acctno,cc_d,dlt_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,"
        str += "  (select scheme_i,sp,dlt_i  from post.dbo.iy where Man_El = 'E' and product is not null) b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and dlt_d<>dlt_i and dlt_i<>'01/01/1900'  union  select scheme_i as Scheme,sp as AcctNo,dlt_d as SP_DLT,dlt_i as Fin_DLT,'M' as remarks from "
        str += "  (select scheme_d,acctno,cc_d,dlt_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,(select scheme_i,sp,dlt_i  from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and dlt_d<>dlt_i and dlt_i<>'01/01/1900'  ) a "

        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,iy_diff1,ele_man) " & _
            "select '30' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "30", 0)

        'Duplicate Certificates
        str = "select  scheme,AcctNo, remarks  from ( select scheme_i as Scheme,sp as AcctNo,'Sanchaypost' as remarks from (select scheme_d,acctno,cc_d,dupcert_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,(select scheme_i,sp,dupcert_i  from post.dbo.iy where Man_El = 'E' and product is not null) b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case dupcert_d when 1 then 'Y' else '' "
        ' dupcert_d 1 maps to 'Y' and any other non-NULL value to ''. Example: dupcert_d 0 against
        ' dupcert_i 'N' is listed. 0 against a dupcert_i of all spaces is not, because trailing
        ' spaces are ignored in the compare. A NULL dupcert_i is never listed.
        str += "  end<>dupcert_i and dupcert_d is not null union  select scheme_i as Scheme,sp as AcctNo,'MDE' as remarks from (select scheme_d,acctno,cc_d,dupcert_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,(select scheme_i,sp,dupcert_i  from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b    "
        str += "  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case dupcert_d when 1 then 'Y' else ''  end<>dupcert_i and dupcert_d is not null ) a order by scheme, acctno,remarks "
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "Duplicate Certificates", fn)

        str = "select  scheme,AcctNo, remarks  from ( select scheme_i as Scheme,sp as AcctNo,'E' as remarks from (select scheme_d,acctno,cc_d,dupcert_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,(select scheme_i,sp,dupcert_i  from post.dbo.iy where Man_El = 'E' and product is not null) b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case dupcert_d when 1 then 'Y' else '' "
        str += "  end<>dupcert_i and dupcert_d is not null union  select scheme_i as Scheme,sp as AcctNo,'M' as remarks from (select scheme_d,acctno,cc_d,dupcert_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,(select scheme_i,sp,dupcert_i  from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b    "
        str += "  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and case dupcert_d when 1 then 'Y' else ''  end<>dupcert_i and dupcert_d is not null ) a  "
        ' Only scheme, key and group code are stored for this check; there are no value columns.
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,ele_man) " & _
              "select '31' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "31", 0)

        'TDS Exemption
        str = " select scheme, acctno,sp_exempted, fin_exempted,remarks from  (select scheme_i as Scheme,sp as AcctNo,TDS_D as SP_Exempted,TDS_I as Fin_Exempted,'Sanchaypost' as remarks from (select scheme_d,acctno,cc_d,tds_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,(select scheme_i,sp,TDS_I   from post.dbo.iy where Man_El = 'E' and product is not null) b    "
        ' scheme_d='scs' is lower case, like 'rd' and 'ppf' earlier, so it picks SCS accounts only
        ' under a case-insensitive collation. TDS flags use a plain <>, so a NULL on either side
        ' is not listed.
        str += "  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and tds_d<>tds_i and  scheme_d='scs'   union  select scheme_i as Scheme,sp as AcctNo,TDS_D as SP_Exempted,TDS_I as Fin_Exempted,'MDE' as remarks from (select scheme_d,acctno,cc_d,tds_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,"
        str += "  (select scheme_i,sp,TDS_I   from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and tds_d<>tds_i and  scheme_d='scs' ) a   order by acctno, remarks"
        dr = Churn.GetDr(str)
        cr.WriteCSV(dr, IO.FileMode.Append, "TDS Exemption", fn)

        str = " select scheme, acctno,sp_exempted, fin_exempted,remarks from  (select scheme_i as Scheme,sp as AcctNo,TDS_D as SP_Exempted,TDS_I as Fin_Exempted,'E' as remarks from (select scheme_d,acctno,cc_d,tds_d  from dbo.dp where man_ed = 'E' and name_d is not null and name_d is not null) a,(select scheme_i,sp,TDS_I   from post.dbo.iy where Man_El = 'E' and product is not null) b    "
        str += "  where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and tds_d<>tds_i and  scheme_d='scs'   union  select scheme_i as Scheme,sp as AcctNo,TDS_D as SP_Exempted,TDS_I as Fin_Exempted,'M' as remarks from (select scheme_d,acctno,cc_d,tds_d  from dbo.dp where man_ed = 'M' and name_d is not null) a,"
        str += "  (select scheme_i,sp,TDS_I   from post.dbo.iy where Man_El = 'M' and product is not null and product is not null) b     where scheme_d=scheme_i and cast(acctno as varchar)+isnull(cc_d,'')=sp and tds_d<>tds_i and  scheme_d='scs' ) a   "
        str = "insert into dbo.Migration_Disc (R_Rule,Scheme,acctno,SP_Diff1,iy_diff1,ele_man) " & _
                    "select '32' as r_rule,* from (" & str & ") a "
        Churn.ExecQry(str, "ImportDisc", "32", 0)

        ' Nothing in this method catches an error. A failure partway leaves the summary rows,
        ' Migration_Disc rows and report sections already written, and this message does not
        ' appear.
        MsgBox("Finished comparison!", MsgBoxStyle.Exclamation, "CBS Migration Keys - DMCC ")
    End Sub
End Class
