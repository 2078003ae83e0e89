' Builds and previews a landscape daily sales report by table type for the date typed in txtDateB,
' using a frmVSPBlank preview form and its VSPrinter control. For each distinct table type,
' CalcTblType supplies one row of figures, and those figures are added into running totals. An
' extra row covers tables with no type, and a total row follows. Below the main table come lists
' that read the fgTmp grid filled during those calls, along with per-POS invoice ranges and voids.
' A right-hand column of extra amounts and three item tables all start from a saved vertical
' position. Every printed line is also passed to obj.AddFGLine, and the error handler always
' re-enables the form.
Imports VSPrinter8Lib
Imports AxVSPrinter8Lib
Imports C1.Win.C1FlexGrid.Classic

Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    Private Sub cmdPrint_M_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint_M.Click
        ' Any runtime error jumps to Err_Renamed, which reports through ErrorProc and resumes at
        ' Err_Exit, so the form is re-enabled and the cursor restored even when a query or print
        ' step fails.
        On Error GoTo Err_Renamed

        Dim rs As FitsRS
        Dim rs2 As FitsRS
        ' These untyped locals are read after each CalcTblType call to build one report row, so
        ' each call must leave fresh values in them before the row string is assembled.
        Dim iii
        Dim vTblType
        Dim ItemName
        Dim ItemQty
        Dim ItemAmt
        Dim iTblName

        Dim iCrdName1
        Dim iCrdName2
        Dim iCrdName3
        Dim iCrdName4

        Dim iTblCnt
        Dim iMealQty
        Dim iSaleAmt
        Dim iFreeAmt
        Dim iSvrFee
        Dim iDiscItem
        Dim iDisc
        Dim iNetAmt
        Dim iTips
        Dim iGiftCard
        Dim iDeposit
        Dim iPayAmt
        Dim iCash
        Dim iPay1Amt
        Dim iPay2Amt
        Dim iPay3Amt
        Dim iPay4Amt
        Dim iOther
        Dim iUnknownAmt

        ' The totals are never given a starting value; as untyped locals they begin as Nothing,
        ' which late-bound addition treats as zero, so each click starts its totals from zero.
        Dim TotTblCnt
        Dim TotMealQty
        Dim TotSaleAmt
        Dim TotFreeAmt
        Dim TotSvrFee
        Dim TotDiscItem
        Dim TotDisc
        Dim TotNetAmt
        Dim TotTips
        Dim TotGiftCard
        Dim TotDeposit
        Dim TotPayAmt
        Dim TotCash
        Dim TotPay1Amt
        Dim TotPay2Amt
        Dim TotPay3Amt
        Dim TotPay4Amt
        Dim TotOther

        Dim iCashOut
        Dim iCigaretteIncome
        Dim iOrchestraDisc

        Dim iPosID
        Dim SumInvTotalAmt As Decimal
        Dim iCancelCnt As Object
        Dim iCancelAmt As Object
        Dim iInvAmt As Object
        Dim iCancelSum As Object

        ' Holds the page height reached after the notes under the main table; the amounts column
        ' and the item tables later jump back to it so they sit beside the invoice block instead
        ' of below it.
        Dim iSaveY As Object

        ' Disabling the form keeps a second click from starting another report while this one is
        ' being built.
        Me.Cursor = Cursors.WaitCursor
        Me.Enabled = False
        ' This calendar-formatted date is used in the header and, through goFC.QuotDate, in every
        ' query, so all sections describe the same business day.
        Dim OPDateFS As Object = FormatFS(txtDateB.Text, gCalendar)

        Dim obj As New frmVSPBlank
        obj.fvHeader = "分區營業日報表" & FormatFS(OPDateFS, "YYYYMMDD")

        obj.fvProgID = "BK0301(M)"

        obj.ResetPage((18), "")
        obj.vsp.Orientation = OrientationSettings.orLandscape

        ' When getMainPayType returns False, fixed labels are used so the header still has four
        ' payment column names.
        If Not getMainPayType(iCrdName1, iCrdName2, iCrdName3, iCrdName4) Then
            iCrdName1 = "信用卡"
            iCrdName2 = "簽帳"
            iCrdName3 = "PAY3"
            iCrdName4 = "PAY4"
        End If

        Dim vHead As Object
        Dim vHead2 As Object
        Dim vStr As Object
        ' Both branches keep 18 columns so every 18-field row lines up; when the box is unchecked,
        ' the complimentary column gets width 1, which hides its values while keeping later cells
        ' in their columns.
        If chkFreeAmt2.Checked = True Then
            vHead = "區別|桌數|客數|消費金額|-招待|服務費|-折價|-折扣|"
            vHead2 = "^950|>550|>600|>1100|>750|>900|>800|>800|"
        Else
            vHead = "區別|桌數|客數|消費金額|(招待)|服務費|-折價|-折扣|"
            vHead2 = "^950|>550|>600|>1100|>1|>900|>800|>800|"
        End If
        vHead = vHead & "營業淨額|代小|-禮券抵|預代收|"
        ' The header adds 8 + 4 + 6 = 18 names, matching the 18 widths in vHead2 and the 18 fields
        ' written into each row string.
        vHead = vHead & "結帳金額|現金|" & iCrdName1 & "|" & iCrdName2 & "|" & iCrdName3 & "|" & iCrdName4 & ";"
        vHead2 = vHead2 & ">1100|>700|>900|>800|"
        vHead2 = vHead2 & ">1100|>1000|>1000|>900|>800|>800;"

        With obj.vsp
            ' "|" separates cells and ";" ends a row, which is why every row string below closes
            ' with ";".
            .TableSep = "|;"
            .FontSize = 11
            .PhysicalPage = True
            .MarginTop = 700
            .MarginBottom = 700
            .MarginLeft = 900
            .MarginRight = 900
            ' StartDoc must run before any output, so the page, margin and font settings above
            ' apply to the whole document.
            .StartDoc()
            .LineSpacing = 135
            .SpaceBefore = 90
            .TextAlign = TextAlignSettings.taLeftBaseline

            vStr = "營業日期：" & OPDateFS & " 店代號: " & gStoreID
            ' CtlText writes without ending the line, so the left, centred and right texts share
            ' one line, and the Paragraph call below closes it.
            .CtlText = vStr

            .TextAlign = TextAlignSettings.taCenterBaseline
            vStr = "分區營業日報表"
            .CtlText = vStr

            .TextAlign = TextAlignSettings.taRightBaseline
            vStr = "BK0301[K]"
            .Paragraph = vStr

            .FontSize = 10
            .TextAlign = TextAlignSettings.taCenterBaseline
            obj.AddFGLine(vStr)

            ' With an empty body argument, this call prints only the header row of the main table.
            .AddTable(vHead2, vHead, "", Color.Yellow, "", True)
            obj.AddFGLine(vHead)

            '***** 計算有多少種區別 *****
            vSQL = "SELECT Distinct TblType  From Tblinfo "
            ' Table types come back in descending order, and each non-blank type becomes one row
            ' in that order.
            vSQL = vSQL & " Order By TblType DESC"

            rs = goFC.Execute(vSQL)
            ' The grid is emptied and given three columns before the CalcTblType calls, so the
            ' merged-check list later reads only rows from this run.
            fgTmp.Rows = 0
            fgTmp.Cols = 3

            ' - 區別
            Do While Not rs.EOF
                vTblType = rs("TblType") & ""
                ' Blank types are skipped here because the empty-type call after the loop reports
                ' them as the "其它" row.
                If vTblType = "" Then
                Else
                    CalcTblType(OPDateFS, vTblType, fgTmp, _
                                iTblCnt, _
                                iMealQty, _
                                iSaleAmt, _
                                iFreeAmt, _
                                iSvrFee, _
                                iDiscItem, _
                                iDisc, _
                                iNetAmt, _
                                iTips, _
                                iGiftCard, _
                                iDeposit, _
                                iPayAmt, _
                                iCash, _
                                iPay1Amt, _
                                iPay2Amt, _
                                iPay3Amt, _
                                iPay4Amt, _
                                iOther, _
                                iUnknownAmt _
                                )

                    ' Each type's figures are added into the totals before its row is printed, so
                    ' the "合計" row equals the sum of every printed row.
                    TotMealQty = TotMealQty + iMealQty
                    TotTblCnt = TotTblCnt + iTblCnt
                    TotSaleAmt = TotSaleAmt + iSaleAmt
                    TotSvrFee = TotSvrFee + iSvrFee
                    TotDisc = TotDisc + iDisc
                    TotNetAmt = TotNetAmt + iNetAmt
                    TotDiscItem = TotDiscItem + iDiscItem
                    TotTips = TotTips + iTips
                    TotGiftCard = TotGiftCard + iGiftCard
                    TotDeposit = TotDeposit + iDeposit
                    TotPayAmt = TotPayAmt + iPayAmt
                    TotCash = TotCash + iCash
                    TotPay1Amt = TotPay1Amt + iPay1Amt
                    TotPay2Amt = TotPay2Amt + iPay2Amt
                    TotPay3Amt = TotPay3Amt + iPay3Amt
                    TotPay4Amt = TotPay4Amt + iPay4Amt
                    TotOther = TotOther + iOther
                    TotFreeAmt = TotFreeAmt + iFreeAmt

                    vStr = vTblType & "|"
                    vStr = vStr & iTblCnt & "|"
                    vStr = vStr & iMealQty & "|"
                    vStr = vStr & FormatFS(iSaleAmt, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iFreeAmt, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iSvrFee, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iDiscItem, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iDisc, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iNetAmt, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iTips, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iGiftCard, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iDeposit, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iPayAmt, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iCash, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iPay1Amt, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iPay2Amt, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iPay3Amt, gAmtFmt) & "|"
                    vStr = vStr & FormatFS(iPay4Amt, gAmtFmt) & ";"

                    ' Each type row reuses the same widths and header, so a new page repeats the
                    ' header above the continuing rows.
                    .AddTable(vHead2, vHead, vStr, Color.Yellow, "", True)
                    obj.AddFGLine(vStr)
                End If
                rs.MoveNext()
            Loop

            ' Passing an empty type asks CalcTblType for the tables without a type; e.g. types
            ' with 3 and 2 tables plus 1 here give 合計 桌數 6.
            vTblType = ""
            CalcTblType(OPDateFS, vTblType, fgTmp, _
                        iTblCnt, _
                        iMealQty, _
                        iSaleAmt, _
                        iFreeAmt, _
                        iSvrFee, _
                        iDiscItem, _
                        iDisc, _
                        iNetAmt, _
                        iTips, _
                        iGiftCard, _
                        iDeposit, _
                        iPayAmt, _
                        iCash, _
                        iPay1Amt, _
                        iPay2Amt, _
                        iPay3Amt, _
                        iPay4Amt, _
                        iOther, _
                        iUnknownAmt _
                        )

            ' These additions must run before the "合計" row is built, or the totals would leave out
            ' the "其它" figures.
            TotTblCnt = TotTblCnt + iTblCnt
            TotMealQty = TotMealQty + iMealQty
            TotSaleAmt = TotSaleAmt + iSaleAmt
            TotSvrFee = TotSvrFee + iSvrFee
            TotDisc = TotDisc + iDisc
            TotNetAmt = TotNetAmt + iNetAmt
            TotDiscItem = TotDiscItem + iDiscItem
            TotTips = TotTips + iTips
            TotGiftCard = TotGiftCard + iGiftCard
            TotDeposit = TotDeposit + iDeposit
            TotPayAmt = TotPayAmt + iPayAmt
            TotCash = TotCash + iCash
            TotPay1Amt = TotPay1Amt + iPay1Amt
            TotPay2Amt = TotPay2Amt + iPay2Amt
            TotPay3Amt = TotPay3Amt + iPay3Amt
            TotPay4Amt = TotPay4Amt + iPay4Amt
            TotOther = TotOther + iOther
            TotFreeAmt = TotFreeAmt + iFreeAmt

            vStr = "其它|"
            vStr = vStr & iTblCnt & "|"
            vStr = vStr & iMealQty & "|"
            vStr = vStr & FormatFS(iSaleAmt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iFreeAmt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iSvrFee, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iDiscItem, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iDisc, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iNetAmt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iTips, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iGiftCard, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iDeposit, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iPayAmt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iCash, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iPay1Amt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iPay2Amt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iPay3Amt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(iPay4Amt, gAmtFmt) & ";"

            .AddTable(vHead2, vHead, vStr, Color.Yellow, "", True)
            obj.AddFGLine(vStr)

            vStr = "合計|"
            vStr = vStr & TotTblCnt & "|"
            vStr = vStr & TotMealQty & "|"
            vStr = vStr & FormatFS(TotSaleAmt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotFreeAmt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotSvrFee, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotDiscItem, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotDisc, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotNetAmt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotTips, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotGiftCard, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotDeposit, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotPayAmt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotCash, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotPay1Amt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotPay2Amt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotPay3Amt, gAmtFmt) & "|"
            vStr = vStr & FormatFS(TotPay4Amt, gAmtFmt) & ";"

            .AddTable(vHead2, vHead, vStr, Color.Yellow, "", True)
            obj.AddFGLine(vStr)

            .TextAlign = TextAlignSettings.taLeftBaseline
            .LineSpacing = 120
            .SpaceBefore = 70

            ' - 已取消桌號(其它)
            vSQL = " SELECT distinct  h.TblName"
            vSQL = vSQL & " From ( Ocheck c Left Join Orderh h on c.CheckNo = h.CheckNo )"
            vSQL = vSQL & "  Left Join TblInfo ti  ON h.TblName = ti.TblName"
            vSQL = vSQL & "  Where c.OPDate = " & goFC.QuotDate(OPDateFS)
            vSQL = vSQL & "    AND c.DelMark <> 'X'"
            vSQL = vSQL & "    AND c.BillTIme <> ''"
            vSQL = vSQL & " AND (ti.TblType = '' or ti.TblType is NULL )"
            rs = goFC.Execute(vSQL)

            ' A comma is added only when another record follows, so names T1 and T2 print as
            ' "T1,T2" with no trailing comma.
            vStr = ""
            Do While Not rs.EOF
                iTblName = rs("TblName") & ""
                vStr = vStr & iTblName
                rs.MoveNext()
                If Not rs.EOF Then
                    vStr = vStr & ","
                End If

            Loop
            If vStr <> "" Then
                .Paragraph = "已取消桌號(其它):" & vStr
                obj.AddFGLine(vStr)
            End If

            .TextAlign = TextAlignSettings.taLeftBaseline

            ' - 併桌
            vStr = ""

            ' Row 0 is not read; any row whose second column exceeds 1 is listed as first column
            ' followed by third column in brackets, so X, 2, Y prints as "X(Y) ".
            For iii = 1 To fgTmp.Rows - 1
                If fgTmp(iii, 1) > 1 Then
                    vStr = vStr & fgTmp(iii, 0) & "("
                    vStr = vStr & fgTmp(iii, 2) & ") "
                End If
            Next

            If vStr <> "" Then
                .Paragraph = "併桌結帳的帳單號：" & vStr
                obj.AddFGLine(vStr)
            End If

            ' The saved position is taken before the invoice lines, because those lines are the
            ' left-hand block that the later sections must sit beside.
            iSaveY = .CurrentY

            .TextAlign = TextAlignSettings.taLeftBaseline

            .LineSpacing = 100
            .SpaceBefore = 50

            ' One record per POSID, giving invoice count, lowest and highest numbers, and amount
            ' sum for the day.
            vSQL = "SELECT POSID, Count(InvNo) as CountInv "
            vSQL = vSQL & " , Min(InvNo) as MinNO"
            vSQL = vSQL & " , Max(InvNo) as MaxNo"
            vSQL = vSQL & " , Sum(InvAmt) as SumInvAmt"
            vSQL = vSQL & " From INVOICE "
            vSQL = vSQL & " Where OPDate  = " & goFC.QuotDate(OPDateFS)
            vSQL = vSQL & " GROUP BY POSID "
            rs = goFC.Execute(vSQL)

            Do While Not rs.EOF
                iPosID = rs("POSID") & ""
                ' Each POS block starts 200 twips lower, leaving a gap between blocks.
                .CurrentY = .CurrentY + 200
                obj.AddFGLine("")

                vStr = iPosID & "_發票起迄號碼: "
                .Paragraph = vStr
                obj.AddFGLine(vStr)

                ' Mid(..., 3) drops the first two characters of the highest number, so "XY0001"
                ' and "XY0050" print as "XY0001-0050".
                vStr = "  " & rs("MinNo") & "-" & Mid(rs("MaxNo"), 3)
                .Paragraph = vStr
                obj.AddFGLine(vStr)

                vStr = "合計張數: " & rs("CountInv") & "張(含作廢)"
                .Paragraph = vStr
                obj.AddFGLine(vStr)

                ' The printed total is all invoices for this POS minus those with any DelMark;
                ' e.g. 10,000 in all with 500 marked prints 9,500.
                SumInvTotalAmt = ValFS(rs("SumInvAmt") & "")
                vSQL = "SELECT Sum(InvAmt) as SumInvAmt "
                vSQL = vSQL & " From INVOICE "
                vSQL = vSQL & " Where OPDate  = " & goFC.QuotDate(OPDateFS)
                vSQL = vSQL & "   AND POSID = " & QuotStr(iPosID, False)
                vSQL = vSQL & "   AND DelMark <> '' "
                iCancelAmt = 0
                rs2 = goFC.Execute(vSQL)
                If Not rs2.EOF Then
                    iCancelAmt = ValFS(rs2("SumInvAmt") & "")
                End If
                vStr = "總計金額: " & FormatFS(SumInvTotalAmt - iCancelAmt, gAmtFmt)
                .Paragraph = vStr
                obj.AddFGLine(vStr)

                ' This list leaves out rows with BNo '00' but keeps rows where BNo is null, so its
                ' count and sum can differ from the amount subtracted above, which covers every
                ' marked invoice.
                vSQL = "SELECT * "
                vSQL = vSQL & " From INVOICE "
                vSQL = vSQL & " Where OPDate  = " & goFC.QuotDate(OPDateFS)
                vSQL = vSQL & "   AND POSID = " & QuotStr(iPosID, False)
                vSQL = vSQL & "   AND DelMark <> '' "
                vSQL = vSQL & "   AND (BNo <> '00' or BNo is null) "
                rs2 = goFC.Execute(vSQL)

                iCancelCnt = 0
                iInvAmt = 0
                iCancelSum = 0
                Do While Not rs2.EOF
                    iInvAmt = ValFS(rs2("InvAmt") & "")
                    vStr = "作廢: " & rs2("InvNo") & " (" & iInvAmt & ")"
                    .Paragraph = vStr
                    obj.AddFGLine(vStr)

                    iCancelCnt = iCancelCnt + 1
                    iCancelSum = iCancelSum + iInvAmt

                    rs2.MoveNext()
                Loop
                vStr = "作廢張數: " & iCancelCnt
                ' The amount is appended only when at least one void was listed, so a POS without
                ' voids prints just the zero count.
                If iCancelCnt > 0 Then
                    vStr = vStr & " 金額:" & iCancelSum
                End If

                .Paragraph = vStr
                obj.AddFGLine(vStr)

                rs.MoveNext()
            Loop

            '******* 其他金額項目 *******
            .LineSpacing = 120
            .SpaceBefore = 70

            .TextAlign = TextAlignSettings.taRightBaseline
            ' Jumping back to the saved height with right alignment prints the extra amounts down
            ' the right side, level with the invoice block.
            .CurrentY = iSaveY

            iCashOut = 0
            '--- 現金支出 ---
            vSQL = "SELECT Sum(Amt) as SumAmt"
            vSQL = vSQL + " From ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(OPDateFS)
            vSQL = vSQL & "   AND i.RefCheckNo <> '' "
            vSQL = vSQL + "  AND i.ItemName like " + QuotStr(_T("支出%", ""), False)
            rs = goFC.Execute(vSQL)
            If Not rs.EOF Then
                ItemAmt = ValFS(rs("SumAmt") & "")
                iCashOut = ItemAmt * -1
            End If

            .CurrentY = .CurrentY + 200
            obj.AddFGLine("")

            vStr = "現金支出: " & FormatFS(iCashOut, "#,##0")
            vStr = FixLenLeft(vStr, 32)
            .Paragraph = vStr
            obj.AddFGLine(vStr)

            '--- 香煙收入 ---
            iCigaretteIncome = 0
            ' Items whose Refkptype is 'CG' are summed, and the line appears only when the sum is
            ' not zero.
            vSQL = "SELECT Sum(Amt) as SumAmt"
            vSQL = vSQL + " From ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(OPDateFS)
            vSQL = vSQL + "   AND i.Refkptype = 'CG' "
            rs = goFC.Execute(vSQL)
            If Not rs.EOF Then
                ItemAmt = ValFS(rs("SumAmt") & "")
                iCigaretteIncome = ItemAmt
            End If
            If iCigaretteIncome <> 0 Then
                obj.AddFGLine("")

                vStr = "香煙收入: " & FormatFS(iCigaretteIncome, "#,##0")
                vStr = FixLenLeft(vStr, 32)
                .Paragraph = vStr
                obj.AddFGLine(vStr)
            End If

            '--- 樂團折讓 ---
            iOrchestraDisc = 0
            ' Uses Price * Qty because these items were charged 0; e.g. 2 items at 150 give 300.
            ' The line appears only when the sum is not zero.
            vSQL = "SELECT Sum(i.Price * i.Qty ) as SumAmt"
            vSQL = vSQL + " From ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(OPDateFS)
            vSQL = vSQL + "   AND OrderPID Like '樂團%' "
            vSQL = vSQL + "   AND ( i.Price > 0 And i.Amt = 0 ) "
            rs = goFC.Execute(vSQL)
            If Not rs.EOF Then
                ItemAmt = ValFS(rs("SumAmt") & "")
                iOrchestraDisc = ItemAmt
            End If
            If iOrchestraDisc <> 0 Then
                obj.AddFGLine("")

                vStr = "樂團招待: " & FormatFS(iOrchestraDisc, "#,##0")
                vStr = FixLenLeft(vStr, 32)
                .Paragraph = vStr
                obj.AddFGLine(vStr)
            End If

            ' - 預收代收
            vSQL = "SELECT i.ItemName, Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
            vSQL = vSQL + "  FROM ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(OPDateFS)
            vSQL = vSQL + "   AND i.RefCheckNo <> ''"
            vSQL = vSQL + "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
            vSQL = vSQL + "   AND i.Price >= 0 "
            vSQL = vSQL + " GROUP BY i.ItemName "
            vSQL = vSQL + " ORDER BY i.ItemName "
            rs = goFC.Execute(vSQL)
            .FontSize = 10
            .FontBold = False

            vHead2 = "<1600|>550|>1000;"
            vHead = " 預收代收|數量|金 額 ;"

            ' The header goes in the body argument with an empty header argument, so it prints as
            ' a plain first row and is not repeated on a new page.
            .AddTable(vHead2, "", vHead)
            obj.AddFGLine(vHead)

            Do While Not rs.EOF
                ItemName = rs("ItemName") & ""
                ItemQty = ValFS(rs("SumQTy") & "")
                ItemAmt = ValFS(rs("SumAmt") & "")

                If ItemQty <> 0 Then
                    vStr = ""

                    vStr = vStr & ItemName & "|"
                    vStr = vStr & ItemQty & "|"
                    vStr = vStr & FormatFS(ItemAmt, gAmtFmt) & "|"
                    .AddTable(vHead2, vHead, vStr, "", "", True)
                    obj.AddFGLine(vStr)
                End If
                rs.MoveNext()
            Loop

            .TextAlign = TextAlignSettings.taCenterBaseline

            ' Returning to the saved height plus 200 starts the discount and deduction tables
            ' level with the amounts column, not below the pre-collection table.
            .CurrentY = iSaveY
            .CurrentY = .CurrentY + 200

            ' - 折價項目
            vSQL = "SELECT TypeNo, ItemName, Price "
            vSQL = vSQL & "   , Sum(Qty) as SumQty"
            vSQL = vSQL & "   , Sum(Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(OPDateFS)
            vSQL = vSQL & "   AND RefCheckNo <> '' "
            vSQL = vSQL & "   AND Price < 0 "
            vSQL = vSQL + "   AND RefKPType <> '' "
            vSQL = vSQL & " GROUP BY TypeNo, ItemName, Price"
            vSQL = vSQL & " ORDER BY TypeNo, ItemName, Price "
            rs = goFC.Execute(vSQL)

            .FontSize = 10
            .FontBold = False

            vHead2 = "<1800|>550|>1000;"
            vHead = " 折價項目|數量|金 額 ;"

            .AddTable(vHead2, "", vHead)
            obj.AddFGLine(vHead)

            Do While Not rs.EOF
                ItemName = rs("ItemName") & ""
                ItemQty = ValFS(rs("SumQTy") & "")
                ItemAmt = ValFS(rs("SumAmt") & "")

                vStr = ""

                vStr = vStr & ItemName & "|"
                vStr = vStr & ItemQty & "|"
                vStr = vStr & FormatFS(ItemAmt, gAmtFmt) & "|"
                .AddTable(vHead2, vHead, vStr, "", "", True)
                obj.AddFGLine(vStr)

                rs.MoveNext()
            Loop

            ' - 扣抵項目
            .CurrentY = .CurrentY + 200

            ' Negative-price items with no RefKPType whose name matches the same pattern as the
            ' cash-out query; unlike that query, this one also requires a negative price.
            vSQL = "SELECT TypeNo, ItemName "
            vSQL = vSQL & "   , Sum(Qty) as SumQty"
            vSQL = vSQL & "   , Sum(Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(OPDateFS)
            vSQL = vSQL & "   AND RefCheckNo <> ''"
            vSQL = vSQL & "   AND Price < 0 "
            vSQL = vSQL & "   AND (RefKPType is NULL or RefKPType = '' ) "
            vSQL = vSQL + "   AND ItemName like " + QuotStr(_T("支出%", ""), False)
            vSQL = vSQL & " GROUP BY TypeNo, ItemName "
            vSQL = vSQL & " ORDER BY TypeNo, ItemName "
            rs = goFC.Execute(vSQL)

            .FontSize = 10
            .FontBold = False

            vHead2 = "<1800|>550|>1000;"
            vHead = " 扣抵項目|數量|金 額 ;"

            .AddTable(vHead2, "", vHead)
            obj.AddFGLine(vHead)

            Do While Not rs.EOF
                ItemName = rs("ItemName") & ""
                ItemQty = ValFS(rs("SumQTy") & "")
                ItemAmt = ValFS(rs("SumAmt") & "")

                vStr = ""

                vStr = vStr & ItemName & "|"
                vStr = vStr & ItemQty & "|"
                vStr = vStr & FormatFS(ItemAmt, gAmtFmt) & "|"
                .AddTable(vHead2, vHead, vStr, "", "", True)
                obj.AddFGLine(vStr)

                rs.MoveNext()
            Loop

            ' A fixed height of 10500 twips puts the signature line at the same place on the page,
            ' whatever the sections above printed.
            .CurrentY = 10500
            .TextAlign = TextAlignSettings.taLeftBaseline
            vStr = "核 准:                            總會計:"
            .CtlText = vStr
            .TextAlign = TextAlignSettings.taRightBaseline
            vStr = "總出納:                           稽 核:                    "
            .CtlText = vStr

            ' EndDoc closes the document before the preview is shown, so the dialog gets the
            ' finished pages.
            .EndDoc()
        End With

        ' The modal dialog returns when closed, and control then falls into Err_Exit, so normal
        ' runs and error runs share the same cleanup.
        obj.ShowDialog()
Err_Exit:
        ' Resume Next keeps cleanup going if a step fails, e.g. when the error occurred before obj
        ' was created and Dispose is called on Nothing.
        On Error Resume Next
        obj.Dispose()
        Me.Enabled = True
        Me.Cursor = Cursors.Default

        Exit Sub
Err_Renamed:
        ErrorProc("fmBK0301_cmdPrint_M_Click")
        Resume Err_Exit
        Resume Next
    End Sub
End Class
