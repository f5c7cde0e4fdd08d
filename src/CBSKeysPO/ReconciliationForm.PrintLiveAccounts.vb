' Builds two encrypted A4 PDF reports on live accounts from the dp table. The first is a summary
' file: per-scheme counts, balances and unpaid interest, followed by tables of extra counts and a
' grand total. The second is a detail file that lists every account, 60 rows to a page. The single
' method runs SQL through Churn.GetDr and Churn.CombineDr, turns each row into iTextSharp table
' cells, and adds each finished table to the open document in order. Rows are split by man_ed, 'E'
' first and then 'M'. Most query failures are logged through Churn.WriteLog, and the report goes
' on with what was already added.
Imports System.Data.SqlClient
Imports pelvaTec
Imports System.Text
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Math
Imports kslCrypto.Crypto
Imports System.IO
Partial Public Class ReconciliationForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes both report files to the working directory under names built from tponame, tStamp and
    ''' tcurdate. Headings come from the form's param1 and param3 text and from start_Time. tcurdate
    ''' is assigned here and keeps its value after the method returns.
    ''' </summary>
    Private Sub PrintLiveAccounts()
        ' Grand total printed at the foot of the summary. It adds the combined per-scheme counts
        ' for all schemes except KVP, KVN, NS8 and NS9, then the row counts of those four from a
        ' separate query.
        Dim LiveTotalAccounts As Double
        Churn.StopTrace()
        ' The wait screen stays up until both documents have been closed at the end of the method.
        pgWheel.ShowWaitScreen("Printing List of Live Accounts")
        ' Keeps characters 0-1, 3-4 and 6-9 of curdate, so a value laid out as dd/MM/yyyy becomes
        ' ddMMyyyy with the separators dropped. A curdate shorter than ten characters makes
        ' Substring throw before any file is created.
        tcurdate = curdate.Substring(0, 2) & curdate.Substring(3, 2) & curdate.Substring(6, 4)
        ' A4 page with margins, in points, of 40 left, 40 right, 20 top and 10 bottom; the detail
        ' document uses the same layout.
        Dim AclDoc As New Document(PageSize.A4, 40, 40, 20, 10)
        ' VB evaluates a With expression once, so the leading-dot calls in this block keep
        ' pointing at this first document object even after AclDoc is later reassigned. Only the
        ' inner With for the second file redirects them.
        With AclDoc
            ' The writer must be bound to the document before Open. The file name is tponame with
            ' apostrophes removed, then _4_4_1_, tStamp and tcurdate. FileMode.Create replaces any
            ' existing file of that name, and closing the document finishes the writer and, by
            ' iTextSharp's default, its stream.
            Dim wrLiveSummary As PdfWriter = PdfWriter.GetInstance(AclDoc, New System.IO.FileStream(tponame.Replace("'", "") & "_4_4_1_" & tStamp & "_" & tcurdate & ".pdf", FileMode.Create))
            Dim encoding1 As New UTF8Encoding()
            ' No user password and an owner password made from a fixed string as UTF-8 bytes, so
            ' the file opens without a password and grants only printing. False selects 40-bit
            ' rather than 128-bit encryption.
            wrLiveSummary.SetEncryption(Nothing, encoding1.GetBytes("12345678"), PdfWriter.ALLOW_PRINTING, False)

            .Open()
            .AddAuthor("Records Office")
            .AddCreator("Migration Support Unit")
            .AddTitle("Migration to CBS")
            ' The PDF subject carries param1's text, the same text printed at the left of the page
            ' header.
            .AddSubject(param1.Text)
            .AddProducer()
            ' Five-column table for the per-account detail list in the second file; it is sized
            ' now but first receives cells when that list starts. Relative widths 1,1,1,3,2 over
            ' 450 points give the account column 450*3/8, about 169 points.
            Dim aclTable As New PdfPTable(5)
            aclTable.TotalWidth = 450
            aclTable.LockedWidth = True
            ' Three Helvetica 8-point fonts: two plain ones for body text and small notes, and a
            ' bold one for titles and totals.
            Dim pColumnFont2 As New Font(iTextSharp.text.Font.HELVETICA, 8, iTextSharp.text.Font.NORMAL, BaseColor.BLACK)
            Dim pColumnFont As New Font(iTextSharp.text.Font.HELVETICA, 8, iTextSharp.text.Font.NORMAL, BaseColor.BLACK)
            Dim pColumnFont1 As New Font(iTextSharp.text.Font.HELVETICA, 8, iTextSharp.text.Font.BOLD, BaseColor.BLACK)
            Dim aclWidths() As Single = {1, 1, 1, 3, 2}
            aclTable.SetWidths(aclWidths)
            aclTable.SpacingBefore = 5
            aclTable.SpacingAfter = 5
            aclTable.HorizontalAlignment = PdfPCell.ALIGN_MIDDLE
            ' Six-column table for the 'E' summary. The 'M' and combined summaries get fresh
            ' tables with the same widths, because this one is already in the document by then.
            ' Widths total 10.9, so the balance column gets 450*3/10.9, about 124 points.
            Dim aclTable1 As New PdfPTable(6)
            aclTable1.TotalWidth = 450
            aclTable1.LockedWidth = True
            Dim aclWidths1() As Single = {0.8, 1.3, 1.8, 1.6, 3, 2.4}
            aclTable1.SetWidths(aclWidths1)
            aclTable1.SpacingBefore = 5
            aclTable1.SpacingAfter = 10
            aclTable1.HorizontalAlignment = PdfPCell.ALIGN_MIDDLE
            ' Nine columns for Additional Information 1: the serial, the scheme and the seven
            ' counts read from query columns 1 to 7.
            Dim aclTable2 As New PdfPTable(9)
            aclTable2.TotalWidth = 450
            aclTable2.LockedWidth = True
            Dim aclWidths2() As Single = {0.4, 0.6, 0.7, 0.7, 0.7, 0.7, 0.7, 0.7, 0.7}
            aclTable2.SetWidths(aclWidths2)
            aclTable2.SpacingBefore = 5
            aclTable2.SpacingAfter = 5
            aclTable2.HorizontalAlignment = PdfPCell.ALIGN_MIDDLE
            ' Three columns for Additional Information 2: serial, description and count.
            Dim aclTable3 As New PdfPTable(3)
            aclTable3.TotalWidth = 450
            aclTable3.LockedWidth = True
            Dim aclWidths3() As Single = {0.23, 1.3, 1.1}
            aclTable3.SetWidths(aclWidths3)
            aclTable3.SpacingBefore = 5
            aclTable3.SpacingAfter = 5
            aclTable3.HorizontalAlignment = PdfPCell.ALIGN_MIDDLE
            'Start page header here
            Dim ptable1 As New PdfPTable(2)

            ' Left header cell with param1's text above start_Time, borderless. ptable1 heads the
            ' first page of each file and is added again after every page break in the detail
            ' lists.
            Dim pCell1 = New PdfPCell(New Phrase(param1.Text & vbCrLf & start_Time, pColumnFont2))
            Dim aclWidths4() As Single = {1.0, 1.0}
            ptable1.SetWidths(aclWidths4)
            ' The header is 500 points wide, wider than the 450-point body tables.
            ptable1.TotalWidth = 500
            ptable1.LockedWidth = True
            pCell1.HorizontalAlignment = Element.ALIGN_LEFT
            pCell1.Border = Rectangle.NO_BORDER
            ptable1.AddCell(pCell1)
            ' The logo lies beside the program. This runs before any Try, so a missing image ends
            ' the method here.
            Dim logo As Image = Image.GetInstance(Path.Combine(Application.StartupPath, "2008_2.jpg"))
            ' Shrinks the image to fit inside 43 by 23 points while keeping its aspect ratio.
            logo.ScaleToFit(43, 23)

            pCell1 = New PdfPCell(logo)
            pCell1.HorizontalAlignment = Element.ALIGN_RIGHT
            pCell1.Border = Rectangle.NO_BORDER
            ptable1.AddCell(pCell1)
            'End page header here
            Dim flagRefresh As Boolean = False
            .Add(ptable1)
            ' Colspan 6 makes the title span one full row. param3's text has its leading label
            ' removed, so only the value after the label appears in the title.
            Dim pCell As New PdfPCell(New Phrase("Summary of Live Accounts from Sanchay Post as on " & param3.Text.Replace("Last working day: ", ""), pColumnFont1))
            pCell.Colspan = 6
            pCell.HorizontalAlignment = PdfPCell.ALIGN_CENTER
            aclTable1.AddCell(pCell)
            ' Column headings; the numeric ones are right aligned so they sit over the
            ' right-aligned values below.
            aclTable1.AddCell(New PdfPCell(New Phrase("Sl.No.", pColumnFont)))
            aclTable1.AddCell(New PdfPCell(New Phrase("Scheme", pColumnFont)))
            Dim pCell9 As New PdfPCell(New Phrase("No. of A/c", pColumnFont))
            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            aclTable1.AddCell(pCell9)
            pCell9 = New PdfPCell(New Phrase("No. of BO A/c", pColumnFont))
            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            aclTable1.AddCell(pCell9)
            pCell9 = New PdfPCell(New Phrase("Balance (Rs.)", pColumnFont))
            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            aclTable1.AddCell(pCell9)
            pCell9 = New PdfPCell(New Phrase("Unpaid Interest (Rs.)", pColumnFont))
            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
            aclTable1.AddCell(pCell9)

            ' Holds each SQL text in turn, and between queries the formatted total strings.
            Dim strPhrase As String = ""

            '=================For SB, CA, SCS, RD PPF etc.===================


            Try
                ' Per scheme for man_ed 'E' rows; the inner select renames SBD to SB so both group
                ' together. Columns are scheme, distinct account count, rows with a non-empty
                ' bo_d, summed balance and summed unpaid interest, with nulls taken as 0. RD LOAN
                ' and PPF LOAN rows count linked rd and PPF accounts (linkac_d not null) and put
                ' their unpaid interest, negated, in the balance column with 0 interest. Being
                ' aggregates without GROUP BY, these two rows appear even when nothing matches,
                ' with a count of 0.
                strPhrase = "select scheme_d," & _
                            "count(distinct acctno),sum(case isnull(bo_d,'') when '' then 0 else 1 end),sum(isnull(balance_d,0)), sum(isnull(unpdint_d,0)) from (select Acctno,CC_D,case when Scheme_D = 'SBD' then 'SB' else scheme_d end as scheme_d ,BO_D,Balance_D,UnpdInt_D,OpenDt_D,Name_D,Addrs_D,Pin_D,PAN_D,JC_D,Mode_D,Hold_D,Sign_D,NomNo_D,Status_D,Pledge_D,ChqBk_D,UnChq_D,Discont_D,Dflt_D,SIAc_D,Hist_D,AgentID_D,LinkAc_D,DLT_D,DupCert_D,TDS_D,NomCnt_D,StChq_D,ACTYPE_D,Minor_D,Man_ED from DP)  A  " & _
                            "where man_ed = 'E' group by scheme_d" & _
                            " union " & _
                            "select scheme_d, tactno,ISNULL(tbo,0),tamt,tsign from (select 'RD LOAN' as scheme_d,count(dp.acctno) as tactno,sum(case isnull(bo_d,'') when '' then 0 "
                strPhrase &= " else 1 end) as tbo,isnull(sum(unpdint_d),0)*-1 as tamt,0 tsign from dp where linkac_d is not null " & _
                             " and scheme_d='rd' and man_ed = 'E') a" & _
                             " union" & _
                             " select 'PPF LOAN',count(dp.acctno),isnull(sum(case isnull(bo_d,'') " & _
                             " when '' then 0 else 1 end),0),  isnull(sum(unpdint_d),0)*-1,0 from dp where linkac_d is not null and scheme_d='PPF' and man_ed = 'E'"
                ' Using disposes the reader even when a row throws. A failure here goes straight
                ' to the outer Catch, which skips every later table of the summary file.
                Using rdrAclE = Churn.GetDr(strPhrase)

                    ' Serials start at 1 for each summary table.
                    Dim srnE As Int16 = 1
                    ' Totals of account and BO counts. Adding the reader's Object values to them
                    ' relies on late-bound conversion, which needs Option Strict Off.
                    Dim tliv1, tliv2 As Int64
                    ' amt1 totals balances and amt2 totals unpaid interest for the closing row.
                    Dim amt1, amt2 As Double
                    While rdrAclE.Read
                        ' Each row adds exactly six cells so the row matches the six columns; a
                        ' missing cell would shift every later row of the table.
                        aclTable1.AddCell(New PdfPCell(New Phrase(srnE.ToString, pColumnFont)))
                        aclTable1.AddCell(New PdfPCell(New Phrase(rdrAclE(0), pColumnFont)))
                        pCell9 = New PdfPCell(New Phrase(rdrAclE(1), pColumnFont))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        pCell9 = New PdfPCell(New Phrase(rdrAclE(2), pColumnFont))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        ' Money values read with four decimals are cut to two. For "1500.0000" the
                        ' dot sits at index 4, which equals length 9 minus 5, so Mid keeps the
                        ' first 7 characters and gives "1500.00". Values of any other shape pass
                        ' through unchanged.
                        Dim tempamt As String = rdrAclE(3)
                        If (tempamt.IndexOf(".") = tempamt.Length - 5) Then
                            tempamt = Mid(tempamt, 1, tempamt.Length - 2)
                        End If


                        pCell9 = New PdfPCell(New Phrase(tempamt, pColumnFont))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        ' The same four-to-two decimal cut applies to the interest column.
                        tempamt = rdrAclE(4)
                        If (tempamt.IndexOf(".") = tempamt.Length - 5) Then
                            tempamt = Mid(tempamt, 1, tempamt.Length - 2)
                        End If
                        'Suppress int for RD and PPF loans
                        If rdrAclE(0) = "PPF" Or rdrAclE(0) = "RD " Then
                            pCell9 = New PdfPCell(New Phrase("0.00", pColumnFont))
                        Else
                            pCell9 = New PdfPCell(New Phrase(tempamt, pColumnFont))
                        End If
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        srnE += 1
                        tliv1 += rdrAclE(1)
                        tliv2 += rdrAclE(2)


                        ' Every row's balance is added, including the negated interest of the loan
                        ' rows. For example, balances of 1000 and an RD LOAN row of -50 give a
                        ' total of 950.
                        amt1 += rdrAclE(3)

                        If rdrAclE(0) <> "PPF" And rdrAclE(0) <> "RD " Then amt2 += rdrAclE(4)
                    End While
                    ' Totals row: an empty serial cell and a Total label, then the Int64 count
                    ' totals converted implicitly to text.
                    aclTable1.AddCell(New PdfPCell(New Phrase("", pColumnFont)))
                    aclTable1.AddCell(New PdfPCell(New Phrase("Total", pColumnFont1)))
                    pCell9 = New PdfPCell(New Phrase(tliv1, pColumnFont1))
                    pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    aclTable1.AddCell(pCell9)
                    pCell9 = New PdfPCell(New Phrase(tliv2, pColumnFont1))
                    pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    aclTable1.AddCell(pCell9)
                    ' Double to string, then padded to two decimals: 950.5 gives "950.50" and 950
                    ' gives "950.00". A value already showing two or more decimals is left as is.
                    strPhrase = amt1
                    If strPhrase.IndexOf(".") = strPhrase.Length - 2 Then
                        strPhrase &= "0"
                    ElseIf strPhrase.IndexOf(".") = -1 Then
                        strPhrase &= ".00"
                    End If


                    pCell9 = New PdfPCell(New Phrase(strPhrase, pColumnFont1))
                    pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    aclTable1.AddCell(pCell9)
                    ' Same padding for the interest total; with no rows read, both totals print as
                    ' 0.00.
                    strPhrase = amt2
                    If strPhrase.IndexOf(".") = strPhrase.Length - 2 Then
                        strPhrase &= "0"
                    ElseIf strPhrase.IndexOf(".") = -1 Then
                        strPhrase &= ".00"
                    End If
                    pCell9 = New PdfPCell(New Phrase(strPhrase, pColumnFont1))
                    pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    aclTable1.AddCell(pCell9)
                    ' The table enters the document only after the last row is read. A failure
                    ' mid-read leaves the whole 'E' summary out.
                    .Add(aclTable1)
                End Using
                ' Second summary, for man_ed 'M' rows. Its own Try logs a failure and lets the
                ' rest of the report continue.
                pCell = New PdfPCell(New Phrase("Summary of Live Accounts from MDE as on " & param3.Text.Replace("Last working day: ", ""), pColumnFont1))
                pCell.Colspan = 6
                pCell.HorizontalAlignment = PdfPCell.ALIGN_CENTER
                ' A fresh six-column table with the saved widths, since the previous table is
                ' already in the document.
                aclTable1 = New PdfPTable(6)
                aclTable1.TotalWidth = 450
                aclTable1.LockedWidth = True
                aclTable1.SetWidths(aclWidths1)
                aclTable1.SpacingBefore = 5
                aclTable1.SpacingAfter = 10
                aclTable1.HorizontalAlignment = PdfPCell.ALIGN_MIDDLE
                aclTable1.AddCell(pCell)
                aclTable1.AddCell(New PdfPCell(New Phrase("Sl.No.", pColumnFont)))
                aclTable1.AddCell(New PdfPCell(New Phrase("Scheme", pColumnFont)))
                pCell9 = New PdfPCell(New Phrase("No. of A/c", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable1.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("No. of BO A/c", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable1.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("Balance (Rs.)", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable1.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("Unpaid Interest (Rs.)", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable1.AddCell(pCell9)

                strPhrase = ""
                Try
                    ' Same query as the 'E' summary, filtered on man_ed 'M'.
                    strPhrase = "select scheme_d," & _
                                "count(distinct acctno),sum(case isnull(bo_d,'') when '' then 0 else 1 end), sum(isnull(balance_d,0)), sum(isnull(unpdint_d,0)) from (select Acctno,CC_D,case when Scheme_D = 'SBD' then 'SB' else scheme_d end as scheme_d ,BO_D,Balance_D,UnpdInt_D,OpenDt_D,Name_D,Addrs_D,Pin_D,PAN_D,JC_D,Mode_D,Hold_D,Sign_D,NomNo_D,Status_D,Pledge_D,ChqBk_D,UnChq_D,Discont_D,Dflt_D,SIAc_D,Hist_D,AgentID_D,LinkAc_D,DLT_D,DupCert_D,TDS_D,NomCnt_D,StChq_D,ACTYPE_D,Minor_D,Man_ED from DP)  A "
                    strPhrase &= " where man_ed = 'M' group by scheme_d" & _
                                " union " & _
                                "select scheme_d, tactno,ISNULL(tbo,0),tamt,tsign from (select 'RD LOAN' as scheme_d,count(dp.acctno) as tactno,sum(case isnull(bo_d,'') when '' then 0 else 1 end) as tbo,isnull(sum(unpdint_d),0)*-1 as tamt,0 tsign from dp where linkac_d is not null " & _
                                " and scheme_d='rd' and man_ed = 'M') a" & _
                                " union" & _
                                " select 'PPF LOAN',count(dp.acctno),isnull(sum(case isnull(bo_d,'') " & _
                                " when '' then 0 else 1 end),0),  isnull(sum(unpdint_d),0)*-1,0 from dp where linkac_d is not null and scheme_d='PPF' and man_ed = 'M'"
                    Using rdrAcl1 = Churn.GetDr(strPhrase)

                        ' Counters and totals are declared inside this block, so they start from
                        ' zero for this table.
                        Dim srn1 As Int16 = 1
                        Dim tliv1, tliv2 As Int64
                        Dim amt1, amt2 As Double
                        While rdrAcl1.Read
                            aclTable1.AddCell(New PdfPCell(New Phrase(srn1.ToString, pColumnFont)))
                            aclTable1.AddCell(New PdfPCell(New Phrase(rdrAcl1(0), pColumnFont)))
                            pCell9 = New PdfPCell(New Phrase(rdrAcl1(1), pColumnFont))
                            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            aclTable1.AddCell(pCell9)
                            pCell9 = New PdfPCell(New Phrase(rdrAcl1(2), pColumnFont))
                            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            aclTable1.AddCell(pCell9)
                            Dim tempamt As String = rdrAcl1(3)
                            If (tempamt.IndexOf(".") = tempamt.Length - 5) Then
                                tempamt = Mid(tempamt, 1, tempamt.Length - 2)
                            End If


                            pCell9 = New PdfPCell(New Phrase(tempamt, pColumnFont))
                            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            aclTable1.AddCell(pCell9)
                            tempamt = rdrAcl1(4)
                            If (tempamt.IndexOf(".") = tempamt.Length - 5) Then
                                tempamt = Mid(tempamt, 1, tempamt.Length - 2)
                            End If
                            'Suppress int for RD and PPF loans
                            If rdrAcl1(0) = "PPF" Or rdrAcl1(0) = "RD " Then
                                pCell9 = New PdfPCell(New Phrase("0.00", pColumnFont))
                            Else
                                pCell9 = New PdfPCell(New Phrase(tempamt, pColumnFont))
                            End If
                            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            aclTable1.AddCell(pCell9)
                            srn1 += 1
                            tliv1 += rdrAcl1(1)
                            tliv2 += rdrAcl1(2)


                            amt1 += rdrAcl1(3)

                            If rdrAcl1(0) <> "PPF" And rdrAcl1(0) <> "RD " Then amt2 += rdrAcl1(4)
                        End While
                        aclTable1.AddCell(New PdfPCell(New Phrase("", pColumnFont)))
                        aclTable1.AddCell(New PdfPCell(New Phrase("Total", pColumnFont1)))
                        pCell9 = New PdfPCell(New Phrase(tliv1, pColumnFont1))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        pCell9 = New PdfPCell(New Phrase(tliv2, pColumnFont1))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        strPhrase = amt1
                        If strPhrase.IndexOf(".") = strPhrase.Length - 2 Then
                            strPhrase &= "0"
                        ElseIf strPhrase.IndexOf(".") = -1 Then
                            strPhrase &= ".00"
                        End If

                        pCell9 = New PdfPCell(New Phrase(strPhrase, pColumnFont1))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        strPhrase = amt2
                        If strPhrase.IndexOf(".") = strPhrase.Length - 2 Then
                            strPhrase &= "0"
                        ElseIf strPhrase.IndexOf(".") = -1 Then
                            strPhrase &= ".00"
                        End If
                        pCell9 = New PdfPCell(New Phrase(strPhrase, pColumnFont1))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        .Add(aclTable1)
                    End Using
                Catch ex As Exception
                    ' Only the message is logged; the report carries on without the 'M' table.
                    Churn.WriteLog(ex.Message)
                End Try
                'Total summary of SB, CA, SCs, RD, PPF  etc.
                'Header
                pCell = New PdfPCell(New Phrase("Total Summary of Live Accounts  as on " & param3.Text.Replace("Last working day: ", ""), pColumnFont1))
                pCell.Colspan = 6
                pCell.HorizontalAlignment = PdfPCell.ALIGN_CENTER
                aclTable1 = New PdfPTable(6)
                aclTable1.TotalWidth = 450
                aclTable1.LockedWidth = True
                aclTable1.SetWidths(aclWidths1)
                aclTable1.SpacingBefore = 5
                aclTable1.SpacingAfter = 10
                aclTable1.HorizontalAlignment = PdfPCell.ALIGN_MIDDLE
                aclTable1.AddCell(pCell)
                aclTable1.AddCell(New PdfPCell(New Phrase("Sl.No.", pColumnFont)))
                aclTable1.AddCell(New PdfPCell(New Phrase("Scheme", pColumnFont)))
                pCell9 = New PdfPCell(New Phrase("No. of A/c", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable1.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("No. of BO A/c", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable1.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("Balance (Rs.)", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable1.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("Unpaid Interest (Rs.)", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable1.AddCell(pCell9)

                strPhrase = ""
                Try
                    ' The first SELECT repeats the per-scheme summary with no man_ed filter. Each
                    ' scheme row therefore covers both 'E' and 'M' rows, and the loan rows cover
                    ' all linked rd and PPF accounts.
                    strPhrase = "select scheme_d," & _
                                "count(distinct acctno),sum(case isnull(bo_d,'') when '' then 0 else 1 end), sum(isnull(balance_d,0)), sum(isnull(unpdint_d,0)) from (select Acctno,CC_D,case when Scheme_D = 'SBD' then 'SB' else scheme_d end as scheme_d ,BO_D,Balance_D,UnpdInt_D,OpenDt_D,Name_D,Addrs_D,Pin_D,PAN_D,JC_D,Mode_D,Hold_D,Sign_D,NomNo_D,Status_D,Pledge_D,ChqBk_D,UnChq_D,Discont_D,Dflt_D,SIAc_D,Hist_D,AgentID_D,LinkAc_D,DLT_D,DupCert_D,TDS_D,NomCnt_D,StChq_D,ACTYPE_D,Minor_D,Man_ED from DP)  A   group by scheme_d" & _
                                " union " & _
                                "select scheme_d, tactno,ISNULL(tbo,0),tamt,tsign from (select 'RD LOAN' as scheme_d,count(dp.acctno) as tactno,sum(case isnull(bo_d,'') when '' then 0 else 1 end) as tbo,isnull(sum(unpdint_d),0)*-1 as tamt,0 tsign from dp where linkac_d is not null " & _
                                " and scheme_d='rd' ) a" & _
                                " union" & _
                                " select 'PPF LOAN',count(dp.acctno),isnull(sum(case isnull(bo_d,'') " & _
                                " when '' then 0 else 1 end),0),  isnull(sum(unpdint_d),0)*-1,0 from dp where linkac_d is not null and scheme_d='PPF'" & _
                                " select scheme_d," & _
                                "count(distinct acctno),sum(case isnull(bo_d,'') when '' then 0 else 1 end), sum(isnull(balance_d,0)), sum(isnull(unpdint_d,0)) from (select Acctno,CC_D,case when Scheme_D = 'SBD' then 'SB' else scheme_d end as scheme_d ,BO_D,Balance_D,UnpdInt_D,OpenDt_D,Name_D,Addrs_D,Pin_D,PAN_D,JC_D,Mode_D,Hold_D,Sign_D,NomNo_D,Status_D,Pledge_D,ChqBk_D,UnChq_D,Discont_D,Dflt_D,SIAc_D,Hist_D,AgentID_D,LinkAc_D,DLT_D,DupCert_D,TDS_D,NomCnt_D,StChq_D,ACTYPE_D,Minor_D,Man_ED from DP)  A "
                    strPhrase &= " where man_ed = 'M' group by scheme_d" & _
                                " union " & _
                                "select scheme_d, tactno,ISNULL(tbo,0),tamt,tsign from (select 'RD LOAN' as scheme_d,count(dp.acctno) as tactno,sum(case isnull(bo_d,'') when '' then 0 else 1 end) as tbo,isnull(sum(unpdint_d),0)*-1 as tamt,0 tsign from dp where linkac_d is not null " & _
                                " and scheme_d='rd' and man_ed = 'M') a" & _
                                " union" & _
                                " select 'PPF LOAN',count(dp.acctno),isnull(sum(case isnull(bo_d,'') " & _
                                " when '' then 0 else 1 end),0),  isnull(sum(unpdint_d),0)*-1,0 from dp where linkac_d is not null and scheme_d='PPF' and man_ed = 'M'"
                    Using rdrAcl As SqlClient.SqlDataReader = Churn.GetDr(strPhrase)

                        Dim srn As Int16 = 1
                        Dim tliv1, tliv2 As Int64
                        Dim amt1, amt2 As Double

                        While rdrAcl.Read
                            'Total of kivatta and NSC should show the number of certificate, not the number of acct no.  [rdrAcl(0) = "KVP"] and [rdrAcl(0) = "KVN"] and [rdrAcl(0) = "NS8"] and [rdrAcl(0) = "NS9"]
                            aclTable1.AddCell(New PdfPCell(New Phrase(srn.ToString, pColumnFont)))
                            ' Scheme and counts are placed exactly as in the 'E' and 'M' tables,
                            ' so the three summaries line up column by column.
                            aclTable1.AddCell(New PdfPCell(New Phrase(rdrAcl(0), pColumnFont)))
                            pCell9 = New PdfPCell(New Phrase(rdrAcl(1), pColumnFont))
                            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            aclTable1.AddCell(pCell9)
                            pCell9 = New PdfPCell(New Phrase(rdrAcl(2), pColumnFont))
                            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            aclTable1.AddCell(pCell9)
                            Dim tempamt As String = rdrAcl(3)
                            If (tempamt.IndexOf(".") = tempamt.Length - 5) Then
                                tempamt = Mid(tempamt, 1, tempamt.Length - 2)
                            End If


                            pCell9 = New PdfPCell(New Phrase(tempamt, pColumnFont))
                            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            aclTable1.AddCell(pCell9)
                            tempamt = rdrAcl(4)
                            If (tempamt.IndexOf(".") = tempamt.Length - 5) Then
                                tempamt = Mid(tempamt, 1, tempamt.Length - 2)
                            End If
                            'Suppress int for RD and PPF loans
                            If rdrAcl(0) = "PPF" Or rdrAcl(0) = "RD " Then
                                pCell9 = New PdfPCell(New Phrase("0.00", pColumnFont))
                            Else
                                pCell9 = New PdfPCell(New Phrase(tempamt, pColumnFont))
                            End If
                            'If Live acct number is KVP/KVN/NS8/NS9 then dont add it to final livebalance.
                            If rdrAcl(0) = "KVP" Or rdrAcl(0) = "KVN" Or rdrAcl(0) = "NS8" Or rdrAcl(0) = "NS9" Then
                            Else
                                ' The four certificate schemes are skipped here and added later
                                ' from a query that counts their rows, not their distinct account
                                ' numbers. RD LOAN and PPF LOAN are not excluded, so their counts
                                ' enter the grand total. Example: SB 100 and RD LOAN 5 add 105
                                ' here; KVP with 10 distinct numbers over 25 rows adds 25 later,
                                ' not 10.
                                LiveTotalAccounts += rdrAcl(1)
                            End If
                            pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            aclTable1.AddCell(pCell9)
                            srn += 1
                            ' The table's own total keeps every row, so it can differ from
                            ' LiveTotalAccounts.
                            tliv1 += rdrAcl(1)
                            tliv2 += rdrAcl(2)


                            amt1 += rdrAcl(3)

                            If rdrAcl(0) <> "PPF" And rdrAcl(0) <> "RD " Then amt2 += rdrAcl(4)
                        End While
                        aclTable1.AddCell(New PdfPCell(New Phrase("", pColumnFont)))
                        aclTable1.AddCell(New PdfPCell(New Phrase("Total", pColumnFont1)))
                        pCell9 = New PdfPCell(New Phrase(tliv1, pColumnFont1))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        pCell9 = New PdfPCell(New Phrase(tliv2, pColumnFont1))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        strPhrase = amt1
                        If strPhrase.IndexOf(".") = strPhrase.Length - 2 Then
                            strPhrase &= "0"
                        ElseIf strPhrase.IndexOf(".") = -1 Then
                            strPhrase &= ".00"
                        End If
                        pCell9 = New PdfPCell(New Phrase(strPhrase, pColumnFont1))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        strPhrase = amt2
                        If strPhrase.IndexOf(".") = strPhrase.Length - 2 Then
                            strPhrase &= "0"
                        ElseIf strPhrase.IndexOf(".") = -1 Then
                            strPhrase &= ".00"
                        End If
                        pCell9 = New PdfPCell(New Phrase(strPhrase, pColumnFont1))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable1.AddCell(pCell9)
                        .Add(aclTable1)
                        ' Indented note placed under the combined table, inside the same Using, so
                        ' it is skipped when the query fails.
                        .Add(New Phrase("               No. of accounts in r/o KVP & NSC show the count of registration numbers; count of certificates shown in Additional Information-2", pColumnFont2))
                    End Using
                Catch ex As Exception
                    Churn.WriteLog(ex.Message)
                End Try
                ' Additional Information 1 title, spanning all nine columns.
                pCell = New PdfPCell(New Phrase("Summary of Live Accounts - Additional Information - 1", pColumnFont1))
                pCell.Colspan = 9
                pCell.HorizontalAlignment = PdfPCell.ALIGN_CENTER
                aclTable2.AddCell(pCell)
                aclTable2.AddCell(New PdfPCell(New Phrase("Sl.No.", pColumnFont)))
                aclTable2.AddCell(New PdfPCell(New Phrase("Scheme", pColumnFont)))
                pCell9 = New PdfPCell(New Phrase("No. of A/c", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable2.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("No. of Sign", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable2.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("No. of Joint A/c", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable2.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("No. of A/c Holders", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable2.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("No. Re. Nomin", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable2.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("No. of Nominees", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable2.AddCell(pCell9)
                pCell9 = New PdfPCell(New Phrase("No. of Minor A/c", pColumnFont))
                pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                aclTable2.AddCell(pCell9)

                'query for summation
                Dim tsum1, tsum2, tsum3, tsum4, tsum5, tsum6, tsum7 As Int64
                ' Serial counter shared by both additional-information tables; it is reset to 1
                ' before the second.
                Dim srn9 As Int16 = 1


                ' Per scheme, excluding kvp, NS8 and ns9, the columns are: distinct accounts;
                ' non-null sign_d; rows where hold_d is not 1 (a null also falls to ELSE and
                ' counts); summed hold_d; rows with a nonzero nomno_d; summed nomcnt_d; and summed
                ' minor_d. Schemes not in the list, KVN included, go through this first branch.
                strPhrase = " select scheme_d,count(distinct acctno),isnull(count(sign_d),0)," & _
                            " isnull(sum(case hold_d when 1 then 0 else 1 end),0)," & _
                            " isnull(sum(hold_d),0),isnull(sum(case isnull(nomno_d,0) when 0 then 0 else 1 end),0),isnull(sum(isnull(nomcnt_d,0)),0)," & _
                            " isnull(sum(isnull(minor_d,0)),0) from (select Acctno,CC_D,case when Scheme_D = 'SBD' then 'SB' else scheme_d end as scheme_d ,BO_D,Balance_D,UnpdInt_D,OpenDt_D,Name_D,Addrs_D,Pin_D,PAN_D,JC_D,Mode_D,Hold_D,Sign_D,NomNo_D,Status_D,Pledge_D,ChqBk_D,UnChq_D,Discont_D,Dflt_D,SIAc_D,Hist_D,AgentID_D,LinkAc_D,DLT_D,DupCert_D,TDS_D,NomCnt_D,StChq_D,ACTYPE_D,Minor_D,Man_ED from DP)  A "
                ' For kvp, NS8 and ns9, SELECT DISTINCT first collapses rows with identical
                ' account, nominee, signature, holder, nominee-count and minor values. Such an
                ' account is counted once in the sums. The ORDER BY sorts the whole union by
                ' scheme.
                strPhrase &= " where scheme_d not in ('kvp','NS8','ns9') group by scheme_d union select scheme_d,count(distinct acctno),count(sign_d),sum(case hold_d when 1 then 0 else 1 end),sum(hold_d)," & _
                             " sum(case isnull(nomno_d,0) when 0 then 0 else 1 end),sum(isnull(nomcnt_d,0))," & _
                             "sum(isnull(minor_d,0)) from (select distinct scheme_d,acctno, nomno_d,sign_d,hold_d,nomcnt_d,minor_d from dp where scheme_d in ('kvp','NS8','ns9')) a group by scheme_d order by scheme_d" & _
                             " select scheme_d," & _
                             "count(distinct acctno),sum(case isnull(bo_d,'') when '' then 0 else 1 end), sum(isnull(balance_d,0)), sum(isnull(unpdint_d,0)) from (select Acctno,CC_D,case when Scheme_D = 'SBD' then 'SB' else scheme_d end as scheme_d ,BO_D,Balance_D,UnpdInt_D,OpenDt_D,Name_D,Addrs_D,Pin_D,PAN_D,JC_D,Mode_D,Hold_D,Sign_D,NomNo_D,Status_D,Pledge_D,ChqBk_D,UnChq_D,Discont_D,Dflt_D,SIAc_D,Hist_D,AgentID_D,LinkAc_D,DLT_D,DupCert_D,TDS_D,NomCnt_D,StChq_D,ACTYPE_D,Minor_D,Man_ED from DP)  A   group by scheme_d" & _
                             " union " & _
                             "select scheme_d, tactno,ISNULL(tbo,0),tamt,tsign from (select 'RD LOAN' as scheme_d,count(dp.acctno) as tactno,sum(case isnull(bo_d,'') when '' then 0 else 1 end) as tbo,isnull(sum(unpdint_d),0)*-1 as tamt,0 tsign from dp where linkac_d is not null " & _
                             " and scheme_d='rd' ) a" & _
                             " union" & _
                             " select 'PPF LOAN',count(dp.acctno),isnull(sum(case isnull(bo_d,'') " & _
                             " when '' then 0 else 1 end),0),  isnull(sum(unpdint_d),0)*-1,0 from dp where linkac_d is not null and scheme_d='PPF'" & _
                             " select scheme_d," & _
                             "count(distinct acctno),sum(case isnull(bo_d,'') when '' then 0 else 1 end), sum(isnull(balance_d,0)), sum(isnull(unpdint_d,0)) from (select Acctno,CC_D,case when Scheme_D = 'SBD' then 'SB' else scheme_d end as scheme_d ,BO_D,Balance_D,UnpdInt_D,OpenDt_D,Name_D,Addrs_D,Pin_D,PAN_D,JC_D,Mode_D,Hold_D,Sign_D,NomNo_D,Status_D,Pledge_D,ChqBk_D,UnChq_D,Discont_D,Dflt_D,SIAc_D,Hist_D,AgentID_D,LinkAc_D,DLT_D,DupCert_D,TDS_D,NomCnt_D,StChq_D,ACTYPE_D,Minor_D,Man_ED from DP)  A "
                strPhrase &= " where man_ed = 'M' group by scheme_d" & _
                       " union " & _
                       "select scheme_d, tactno,ISNULL(tbo,0),tamt,tsign from (select 'RD LOAN' as scheme_d,count(dp.acctno) as tactno,sum(case isnull(bo_d,'') when '' then 0 else 1 end) as tbo,isnull(sum(unpdint_d),0)*-1 as tamt,0 tsign from dp where linkac_d is not null " & _
                       " and scheme_d='rd' and man_ed = 'M') a" & _
                       " union" & _
                       " select 'PPF LOAN',count(dp.acctno),isnull(sum(case isnull(bo_d,'') " & _
                       " when '' then 0 else 1 end),0),  isnull(sum(unpdint_d),0)*-1,0 from dp where linkac_d is not null and scheme_d='PPF' and man_ed = 'M'"
                ' No inner Try here: a failure jumps to the outer Catch. Additional Information 2,
                ' the grand total and the closing lines are then left out of the file.
                Using rdrAcl = Churn.GetDr(strPhrase)
                    While rdrAcl.Read
                        ' Nine cells per row: the serial plus query columns 0 to 7.
                        aclTable2.AddCell(New PdfPCell(New Phrase(srn9.ToString, pColumnFont)))
                        aclTable2.AddCell(New PdfPCell(New Phrase(rdrAcl(0), pColumnFont)))
                        pCell9 = New PdfPCell(New Phrase(rdrAcl(1), pColumnFont))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable2.AddCell(pCell9)
                        pCell9 = New PdfPCell(New Phrase(rdrAcl(2), pColumnFont))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable2.AddCell(pCell9)

                        pCell9 = New PdfPCell(New Phrase(rdrAcl(3), pColumnFont))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable2.AddCell(pCell9)
                        pCell9 = New PdfPCell(New Phrase(rdrAcl(4), pColumnFont))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable2.AddCell(pCell9)
                        pCell9 = New PdfPCell(New Phrase(rdrAcl(5), pColumnFont))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable2.AddCell(pCell9)
                        pCell9 = New PdfPCell(New Phrase(rdrAcl(6), pColumnFont))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable2.AddCell(pCell9)
                        pCell9 = New PdfPCell(New Phrase(rdrAcl(7), pColumnFont))
                        pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                        aclTable2.AddCell(pCell9)
                        srn9 += 1
                        ' Column totals for the closing row, built by late-bound addition of the
                        ' reader values into Int64.
                        tsum1 += rdrAcl(1)
                        tsum2 += rdrAcl(2)
                        tsum3 += rdrAcl(3)
                        tsum4 += rdrAcl(4)
                        tsum5 += rdrAcl(5)
                        tsum6 += rdrAcl(6)
                        tsum7 += rdrAcl(7)
                    End While
                    ' Totals row: empty serial, Total label, then the seven sums in column order.
                    aclTable2.AddCell(New PdfPCell(New Phrase("", pColumnFont)))
                    aclTable2.AddCell(New PdfPCell(New Phrase("Total", pColumnFont1)))
                    pCell9 = New PdfPCell(New Phrase(tsum1, pColumnFont1))
                    pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    aclTable2.AddCell(pCell9)
                    pCell9 = New PdfPCell(New Phrase(tsum2, pColumnFont1))
                    pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    aclTable2.AddCell(pCell9)
                    pCell9 = New PdfPCell(New Phrase(tsum3, pColumnFont1))
                    pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    aclTable2.AddCell(pCell9)
                    pCell9 = New PdfPCell(New Phrase(tsum4, pColumnFont1))
                    pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    aclTable2.AddCell(pCell9)
                    pCell9 = New PdfPCell(New Phrase(tsum5, pColumnFont1))
                    pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    aclTable2.AddCell(pCell9)
                    pCell9 = New PdfPCell(New Phrase(tsum6, pColumnFont1))
                    pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    aclTable2.AddCell(pCell9)
                    pCell9 = New PdfPCell(New Phrase(tsum7, pColumnFont1))
                    pCell9.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                    aclTable2.AddCell(pCell9)
                    .Add(aclTable2)
                End Using
                pCell = New PdfPCell(New Phrase("Summary of Live Accounts - Additional Information - 2", pColumnFont1))
                pCell.Colspan = 3
                pCell.HorizontalAlignment = PdfPCell.ALIGN_CENTER

                aclTable3.AddCell(pCell)
                aclTable3.AddCell(New PdfPCell(New Phrase("Sl.No.", pColumnFont)))
                aclTable3.AddCell(New PdfPCell(New Phrase("Description", pColumnFont)))
                aclTable3.AddCell(New PdfPCell(New Phrase("Count", pColumnFont)))
                ' Serials restart for Additional Information 2.
                srn9 = 1

                ' This reader only feeds LiveTotalAccounts. It adds count(acctno) for each of the
                ' four certificate schemes; without distinct, that counts every row. Nothing from
                ' it is drawn.
                strPhrase = "select scheme_d,isnull(count(acctno),0) from dp where scheme_d in ('KVN','KVP','NS8','NS9') group by scheme_d order by scheme_d"
                Using rdrAcl = Churn.GetDr(strPhrase)
                    While rdrAcl.Read
                        LiveTotalAccounts += rdrAcl(1)
                    End While
                End Using

                ' Same query run through Churn.CombineDr; the returned string goes into the count
                ' cell as it is.
                strPhrase = Churn.CombineDr("select scheme_d,isnull(count(acctno),0) from dp where scheme_d in ('KVN','KVP','NS8','NS9') group by scheme_d order by scheme_d")
                aclTable3.AddCell(New PdfPCell(New Phrase(srn9.ToString, pColumnFont)))
                aclTable3.AddCell(New PdfPCell(New Phrase("No. of Certificates", pColumnFont)))
                aclTable3.AddCell(New PdfPCell(New Phrase(strPhrase, pColumnFont)))
                srn9 += 1

                ' Rows with pledge_d = 1, grouped by scheme.
                strPhrase = Churn.CombineDr("select scheme_d,isnull(count(acctno),0) from dp where pledge_d=1 group by scheme_d order by scheme_d")
                aclTable3.AddCell(New PdfPCell(New Phrase(srn9.ToString, pColumnFont)))
                aclTable3.AddCell(New PdfPCell(New Phrase("No. of Pledged Accounts / Certificates", pColumnFont)))
                aclTable3.AddCell(New PdfPCell(New Phrase(strPhrase, pColumnFont)))
                srn9 += 1


                ' Counts come from dcl.indexreg rather than dp, grouped by the four actype codes
                ' listed.
                strPhrase = Churn.CombineDr("select actype,COUNT(acctno) from dcl.indexreg where actype in ('NS','NJ','H1','H2') group by actype ")

                aclTable3.AddCell(New PdfPCell(New Phrase(srn9.ToString, pColumnFont)))
                aclTable3.AddCell(New PdfPCell(New Phrase("No. of Nrega Accounts", pColumnFont)))
                aclTable3.AddCell(New PdfPCell(New Phrase(strPhrase, pColumnFont)))
                srn9 += 1
                ' rtrim strips trailing spaces from the scheme names in this combined string.
                strPhrase = Churn.CombineDr("select rtrim(scheme_d),isnull(count(acctno),0) from dp where siac_d is not null group by scheme_d order by scheme_d")
                aclTable3.AddCell(New PdfPCell(New Phrase(srn9.ToString, pColumnFont)))
                aclTable3.AddCell(New PdfPCell(New Phrase("No. of Accounts with Standing Instructions", pColumnFont)))
                aclTable3.AddCell(New PdfPCell(New Phrase(strPhrase, pColumnFont)))
                srn9 += 1

                ' Each UNION branch yields one label and one number, read below as description and
                ' count rows. With no ORDER BY, the row order is left to the server. The labels
                ' all differ, so UNION drops none of the branches.
                Using rdrAcl As SqlClient.SqlDataReader = Churn.GetDr("select 'No.of Cheque Accounts',isnull(count(acctno),0) from dp where chqbk_d=1 " & _
                                                                      "union select 'No.of Accounts with Unused Cheques',isnull(count(acctno),0) from dp where unchq_d>0 " & _
                                                                      "union select 'No.of Unused Cheques',isnull(sum(unchq_d),0) from dp where unchq_d>0 " & _
                                                                      "union select 'No.of Stopped Cheques',isnull(sum(stchq_d),0) from dp where stchq_D>0 " & _
                                                                      "union select 'No.of Silent Accounts',isnull(count(acctno),0) from dp where status_d='S' " & _
                                                                      "union select 'No.of PPF-HUF Accounts',isnull(count(acctno),0) from dp where scheme_d='ppf' and actype_d='H' " & _
                                                                      "union select 'No.of RD Accounts with defaults',isnull(count(acctno),0) from dp where scheme_d='rd' and dflt_d>1 " & _
                                                                      "union select 'No.of Discontinued RD Accounts',isnull(count(acctno),0) from dp where scheme_d='rd' and discont_d='Y' " & _
                                                                      "union select 'No.of SCS Accounts exempted from TDS for current financial year',isnull(count(acctno),0) from dp where scheme_d='scs' and tds_d='Y' " & _
                                                                      "union select 'No.of Agents with SB account',ISNULL(count(distinct agentid),0) from dcl.agt_act")

                    ' Serials continue from the rows added above.
                    While rdrAcl.Read
                        aclTable3.AddCell(New PdfPCell(New Phrase(srn9.ToString, pColumnFont)))
                        aclTable3.AddCell(New PdfPCell(New Phrase(rdrAcl(0), pColumnFont)))
                        aclTable3.AddCell(New PdfPCell(New Phrase(rdrAcl(1), pColumnFont)))
                        srn9 += 1

                    End While
                End Using
                ' LiveTotalAccounts is a Double concatenated in its default string form, so a
                ' total of 130 prints as "130".
                pCell = New PdfPCell(New Phrase("Total Number of Live Accounts " & LiveTotalAccounts, pColumnFont1))
                pCell.Colspan = 3
                pCell.HorizontalAlignment = PdfPCell.ALIGN_CENTER
                aclTable3.AddCell(pCell)
                .Add(aclTable3)

                ' Separator line closing the summary body.
                .Add(New Paragraph("~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~", pColumnFont))
                .Add(New Paragraph("CBSKeys-4_4_2  28-01-2016 by Migration Support Unit", pColumnFont2))
                ' Completion stamp in dd/MM/yyyy HH:mm, taken when this line runs.
                .Add(New Paragraph("Report completed at " & Now.ToString("dd/MM/yyyy HH:mm"), pColumnFont2))

            Catch ex As Exception
                ' Logs and falls through to Close, so the file keeps everything added before the
                ' failure.
                Churn.WriteLog(ex.Message)
            End Try
            ' Close writes the PDF out; the detail file is built only after this.
            .Close()

            ' Second file: a new document object with the same page size and margins. The
            ' surrounding With still refers to the first, now closed document, so the inner With
            ' below is what routes the dot calls here.
            AclDoc = New Document(PageSize.A4, 40, 40, 20, 10)
            With AclDoc
                ' Bound before Open like the first file; the name puts _LiveAccounts_2_4_3_ and a
                ' space before tStamp and tcurdate.
                Dim wrLiveDetails As PdfWriter = PdfWriter.GetInstance(AclDoc, New System.IO.FileStream(tponame.Replace("'", "") & "_LiveAccounts_2_4_3_ " & tStamp & "_" & tcurdate & ".pdf", FileMode.Create))
                ' Same encryption with permissions 0, so anyone opening the file without the owner
                ' password is granted nothing, not even printing.
                wrLiveDetails.SetEncryption(Nothing, encoding1.GetBytes("12345678"), 0, False)

                .Open()
                .AddAuthor("Records Office")
                .AddCreator("Migration Support Unit")
                .AddTitle("Migration to CBS")
                .AddSubject(param1.Text)
                .AddProducer()
                ' The header table built for the first file also heads this one.
                .Add(ptable1)
                ' pCell keeps this title until the 'M' list replaces it. Each page break re-adds
                ' it as the first row of the new table.
                pCell = New PdfPCell(New Phrase("List of Live Accounts from Sanchay Post as on " & param3.Text.Replace("Last working day: ", ""), pColumnFont2))
                pCell.Colspan = 5
                pCell.HorizontalAlignment = PdfPCell.ALIGN_CENTER
                ' aclTable was sized at the start of the method but first receives cells here.
                aclTable.AddCell(pCell)
                aclTable.AddCell(New PdfPCell(New Phrase("Sl. No.", pColumnFont2)))
                aclTable.AddCell(New PdfPCell(New Phrase("Scheme", pColumnFont2)))
                aclTable.AddCell(New PdfPCell(New Phrase("Scheme-Sl.", pColumnFont2)))
                aclTable.AddCell(New PdfPCell(New Phrase("Account No. / CC No.", pColumnFont2)))
                pCell9 = New PdfPCell(New Phrase("Last Balance.", pColumnFont2))
                pCell9.HorizontalAlignment = Element.ALIGN_RIGHT
                aclTable.AddCell(pCell9)

                strPhrase = ""
                Try
                    ' Only the Sanchay Post rows (man_ed 'E') are listed. RD and PPF linked
                    ' accounts add loan rows showing unpdint_d as stored, not negated as in the
                    ' summary. The account column is the number alone when cc_d is '', otherwise
                    ' the number, " - " and cc_d, so 1234 with "A1" reads "1234 - A1". ORDER BY
                    ' works on that varchar alias, so account numbers sort as text, "10" before
                    ' "9".
                    strPhrase = " select scheme_d,cast(acctno as varchar)++case cc_d when '' then '' else ' - '+cc_d end as acctno,balance_d from (select Acctno,CC_D,case when Scheme_D = 'SBD' then 'SB' else scheme_d end as scheme_d ,BO_D,Balance_D,UnpdInt_D,OpenDt_D,Name_D,Addrs_D,Pin_D,PAN_D,JC_D,Mode_D,Hold_D,Sign_D,NomNo_D,Status_D,Pledge_D,ChqBk_D,UnChq_D,Discont_D,Dflt_D,SIAc_D,Hist_D,AgentID_D,LinkAc_D,DLT_D,DupCert_D,TDS_D,NomCnt_D,StChq_D,ACTYPE_D,Minor_D,Man_ED from DP)  A where man_ed = 'E' union "
                    strPhrase &= " select 'RD LOAN',cast(acctno as varchar)++case cc_d when '' then '' else ' - '+cc_d end as acctno,unpdint_d from " & _
                                 " dp  where scheme_d='RD' and linkac_d is not null and man_ed = 'E'" & _
                                 " union" & _
                                 " select 'PPF LOAN',cast(acctno as varchar)++case cc_d" & _
                                 " when '' then ''  else ' - '+cc_d end as acctno,unpdint_d" & _
                                 " from dp where scheme_d='PPF' and linkac_d is not null and man_ed = 'E' order by scheme_d,acctno"
                    Using rdrKyc As SqlClient.SqlDataReader = Churn.GetDr(strPhrase)
                        ' srnKyc numbers every row of the list, srnKyc2 restarts within each
                        ' scheme, and ctr counts rows on the current page.
                        Dim srnKyc As Int64 = 1
                        Dim srnKyc2 As Int64 = 1
                        Dim outscheme As String = ""
                        Dim ctr As Integer = 1
                        While rdrKyc.Read
                            aclTable.AddCell(New PdfPCell(New Phrase(srnKyc.ToString, pColumnFont2)))
                            aclTable.AddCell(New PdfPCell(New Phrase(rdrKyc(0).ToString, pColumnFont2)))
                            ' Rows arrive ordered by scheme_d, so a change of scheme marks a new
                            ' group and its serial goes back to 1: rows SB, SB, RD get 1, 2, 1.
                            If outscheme <> rdrKyc(0) Then
                                outscheme = rdrKyc(0)
                                srnKyc2 = 1
                            End If
                            aclTable.AddCell(New PdfPCell(New Phrase(srnKyc2, pColumnFont2)))
                            aclTable.AddCell(New PdfPCell(New Phrase(rdrKyc(1), pColumnFont2)))


                            ' ToString turns a DBNull balance into an empty cell instead of
                            ' failing the conversion.
                            pCell9 = New PdfPCell(New Phrase(rdrKyc(2).ToString, pColumnFont2))
                            pCell9.HorizontalAlignment = Element.ALIGN_RIGHT
                            aclTable.AddCell(pCell9)

                            srnKyc += 1
                            srnKyc2 += 1
                            ' At this check ctr equals the number of rows on the page, so the
                            ' break comes after every 60th row: rows 1 to 60 on one page, 61 to
                            ' 120 on the next. The page gets a time row and is added, then a new
                            ' page starts with the header and a fresh table repeating the title
                            ' and column headings.
                            If ctr = 60 Then
                                ctr = 1
                                ' In dd/MM/yyy, yyy shows the year with at least three digits, so
                                ' a four-digit year prints whole.
                                Dim pCellTime As New PdfPCell(New Phrase("Page Time: " & Now.ToString("dd/MM/yyy HH:mm:ss"), pColumnFont2))
                                pCellTime.Colspan = 5
                                pCellTime.HorizontalAlignment = Element.ALIGN_RIGHT
                                aclTable.AddCell(pCellTime)
                                .Add(aclTable)
                                .NewPage()
                                .Add(ptable1)
                                ' The continuation table uses wider spacing, 10 before and 20
                                ' after, than the first page's table.
                                aclTable = New PdfPTable(5)
                                aclTable.TotalWidth = 450
                                aclTable.LockedWidth = True
                                aclTable.SetWidths(aclWidths)

                                aclTable.HorizontalAlignment = PdfPCell.ALIGN_MIDDLE
                                aclTable.SpacingBefore = 10
                                aclTable.SpacingAfter = 20
                                aclTable.AddCell(pCell)

                                aclTable.AddCell(New PdfPCell(New Phrase("Sl. No.", pColumnFont2)))
                                aclTable.AddCell(New PdfPCell(New Phrase("Scheme", pColumnFont2)))
                                aclTable.AddCell(New PdfPCell(New Phrase("Scheme-Sl.", pColumnFont2)))
                                aclTable.AddCell(New PdfPCell(New Phrase("Account No. / CC No.", pColumnFont2)))
                                pCell9 = New PdfPCell(New Phrase("Last Balance.", pColumnFont2))
                                pCell9.HorizontalAlignment = Element.ALIGN_RIGHT
                                aclTable.AddCell(pCell9)
                                ' Marks that the current table holds only the title and headings
                                ' so far.
                                flagRefresh = True
                            Else
                                ctr += 1
                                flagRefresh = False
                            End If
                        End While
                        ' After the loop, the last page's table is added with its own time row
                        ' unless the final row just forced a break. With no rows at all,
                        ' flagRefresh is still False from its declaration, so a table of headings
                        ' only is added.
                        If flagRefresh = False Then
                            Dim pCellTime As New PdfPCell(New Phrase("Page Time: " & Now.ToString("dd/MM/yyy HH:mm:ss"), pColumnFont2))
                            pCellTime.Colspan = 5
                            pCellTime.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            aclTable.AddCell(pCellTime)
                            .Add(aclTable)
                        End If
                    End Using
                Catch ex As Exception
                    ' A failure inside the loop leaves the current page's table out; pages added
                    ' earlier stay in the document.
                    Churn.WriteLog(ex.Message)
                End Try
                'MDE List
                ptable1 = New PdfPTable(2)

                ' The header is rebuilt with the same text and logo before the 'M' list.
                pCell1 = New PdfPCell(New Phrase(param1.Text & vbCrLf & start_Time, pColumnFont2))

                ptable1.SetWidths(aclWidths4)
                ptable1.TotalWidth = 500
                ptable1.LockedWidth = True
                pCell1.HorizontalAlignment = Element.ALIGN_LEFT
                pCell1.Border = Rectangle.NO_BORDER
                ptable1.AddCell(pCell1)
                ' The same Image object is rescaled to the bounds it already has.
                logo.ScaleToFit(43, 23)

                pCell1 = New PdfPCell(logo)
                pCell1.HorizontalAlignment = Element.ALIGN_RIGHT
                pCell1.Border = Rectangle.NO_BORDER
                ptable1.AddCell(pCell1)
                'End page header here
                .Add(ptable1)
                ' A new table is needed because the Sanchay Post list table may already be in the
                ' document or hold the headers of an unused page.
                aclTable = New PdfPTable(5)
                aclTable.TotalWidth = 450
                aclTable.LockedWidth = True
                aclTable.SetWidths(aclWidths)
                aclTable.SpacingBefore = 5
                aclTable.SpacingAfter = 5
                aclTable.HorizontalAlignment = PdfPCell.ALIGN_MIDDLE
                ' No NewPage comes before this list, so it follows the previous list on the same
                ' page when room is left.
                pCell = New PdfPCell(New Phrase("List of Live Accounts from MDE as on " & param3.Text.Replace("Last working day: ", ""), pColumnFont2))
                pCell.Colspan = 5
                pCell.HorizontalAlignment = PdfPCell.ALIGN_CENTER
                aclTable.AddCell(pCell)
                aclTable.AddCell(New PdfPCell(New Phrase("Sl. No.", pColumnFont2)))
                aclTable.AddCell(New PdfPCell(New Phrase("Scheme", pColumnFont2)))
                aclTable.AddCell(New PdfPCell(New Phrase("Scheme-Sl.", pColumnFont2)))
                aclTable.AddCell(New PdfPCell(New Phrase("Account No. / CC No.", pColumnFont2)))
                pCell9 = New PdfPCell(New Phrase("Last Balance.", pColumnFont2))
                pCell9.HorizontalAlignment = Element.ALIGN_RIGHT
                aclTable.AddCell(pCell9)

                strPhrase = ""
                Try
                    ' Same query as the Sanchay Post list, for the MDE rows (man_ed 'M').
                    strPhrase = " select scheme_d,cast(acctno as varchar)++case cc_d when '' then '' else ' - '+cc_d end as acctno,balance_d from (select Acctno,CC_D,case when Scheme_D = 'SBD' then 'SB' else scheme_d end as scheme_d ,BO_D,Balance_D,UnpdInt_D,OpenDt_D,Name_D,Addrs_D,Pin_D,PAN_D,JC_D,Mode_D,Hold_D,Sign_D,NomNo_D,Status_D,Pledge_D,ChqBk_D,UnChq_D,Discont_D,Dflt_D,SIAc_D,Hist_D,AgentID_D,LinkAc_D,DLT_D,DupCert_D,TDS_D,NomCnt_D,StChq_D,ACTYPE_D,Minor_D,Man_ED from DP)  A where man_ed = 'M' "
                    strPhrase &= " union select 'RD LOAN',cast(acctno as varchar)++case cc_d when '' then '' else ' - '+cc_d end as acctno,unpdint_d from dp" & _
                                 " where scheme_d='RD' and linkac_d is not null and man_ed = 'M'" & _
                                 " union" & _
                                 " select 'PPF LOAN',cast(acctno as varchar)++case cc_d" & _
                                 " when '' then '' else ' - '+cc_d end as acctno,unpdint_d" & _
                                 " from dp where scheme_d='PPF' and linkac_d is not null and man_ed = 'M' order by scheme_d,acctno"
                    Using rdrKyc As SqlClient.SqlDataReader = Churn.GetDr(strPhrase)
                        Dim srnKyc As Int64 = 1
                        Dim srnKyc2 As Int64 = 1
                        Dim outscheme As String = ""
                        ' Row counters restart for this list, but flagRefresh is not reset. Every
                        ' row sets it, so only an empty 'M' list sees the value left by the first
                        ' list.
                        Dim ctr As Integer = 1
                        While rdrKyc.Read
                            aclTable.AddCell(New PdfPCell(New Phrase(srnKyc.ToString, pColumnFont2)))
                            aclTable.AddCell(New PdfPCell(New Phrase(rdrKyc(0).ToString, pColumnFont2)))
                            ' Same per-scheme serial reset as in the 'E' list.
                            If outscheme <> rdrKyc(0) Then
                                outscheme = rdrKyc(0)
                                srnKyc2 = 1
                            End If
                            aclTable.AddCell(New PdfPCell(New Phrase(srnKyc2, pColumnFont2)))
                            aclTable.AddCell(New PdfPCell(New Phrase(rdrKyc(1), pColumnFont2)))


                            ' A DBNull balance again becomes an empty cell through ToString.
                            pCell9 = New PdfPCell(New Phrase(rdrKyc(2).ToString, pColumnFont2))
                            pCell9.HorizontalAlignment = Element.ALIGN_RIGHT
                            aclTable.AddCell(pCell9)

                            srnKyc += 1
                            srnKyc2 += 1
                            ' Same 60-row page break as the 'E' list, re-adding the header and the
                            ' 'M' title on each new page.
                            If ctr = 60 Then
                                ctr = 1
                                Dim pCellTime As New PdfPCell(New Phrase("Page Time: " & Now.ToString("dd/MM/yyy HH:mm:ss"), pColumnFont2))
                                pCellTime.Colspan = 5
                                pCellTime.HorizontalAlignment = Element.ALIGN_RIGHT
                                aclTable.AddCell(pCellTime)
                                .Add(aclTable)
                                .NewPage()
                                .Add(ptable1)
                                aclTable = New PdfPTable(5)
                                aclTable.TotalWidth = 450
                                aclTable.LockedWidth = True
                                aclTable.SetWidths(aclWidths)

                                aclTable.HorizontalAlignment = PdfPCell.ALIGN_MIDDLE
                                aclTable.SpacingBefore = 10
                                aclTable.SpacingAfter = 20
                                aclTable.AddCell(pCell)

                                aclTable.AddCell(New PdfPCell(New Phrase("Sl. No.", pColumnFont2)))
                                aclTable.AddCell(New PdfPCell(New Phrase("Scheme", pColumnFont2)))
                                aclTable.AddCell(New PdfPCell(New Phrase("Scheme-Sl.", pColumnFont2)))
                                aclTable.AddCell(New PdfPCell(New Phrase("Account No. / CC No.", pColumnFont2)))
                                pCell9 = New PdfPCell(New Phrase("Last Balance.", pColumnFont2))
                                pCell9.HorizontalAlignment = Element.ALIGN_RIGHT
                                aclTable.AddCell(pCell9)
                                flagRefresh = True
                            Else
                                ctr += 1
                                flagRefresh = False
                            End If
                        End While
                        ' Adds the last page's table unless the final row just caused a break.
                        If flagRefresh = False Then
                            Dim pCellTime As New PdfPCell(New Phrase("Page Time: " & Now.ToString("dd/MM/yyy HH:mm:ss"), pColumnFont2))
                            pCellTime.Colspan = 5
                            pCellTime.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                            aclTable.AddCell(pCellTime)
                            .Add(aclTable)
                        End If
                    End Using
                Catch ex As Exception
                    ' Only the message is logged; the document is still closed below with the rows
                    ' already added.
                    Churn.WriteLog(ex.Message)
                End Try
                ' Closes the second file; this is reached even when the 'M' query failed.
                .Close()
                'End of MDE List
            End With
            ' Closes the wait screen once both files are written. It runs only when no exception
            ' has escaped the method.
            pgWheel.CloseWaitScreen()
        End With
    End Sub
End Class
