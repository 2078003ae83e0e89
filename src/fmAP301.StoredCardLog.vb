' Prints three daily report sections into moPrintForm: a turnover summary that compares checks and
' customers with table and seat counts, a stored-value card transaction log with a per-type
' summary, and lists of product orders placed or picked up that day. Each routine builds SQL text
' in bmADODB.vSQL, runs it through goFC.Execute, and walks the returned FitsRS until EOF. Rows are
' built with "#" between columns and ";" at the end, matching format strings whose width and
' alignment entries line up with those columns. The turnover and card sections send each row both
' to vsp and to moPrintForm.AddFGLine, while the order lists go to vsp only. The card log keeps a
' running sale total in its detail loop and uses it in the later summary, so the detail query must
' run first.
Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

#Region " Methods : Reports list and print "

    '======================================================
    '20120130
    Private Sub PrintTORate(ByVal pvOPDate As Object)
        ' Resume Next means a failing query does not stop the routine: the totals keep the zeros
        ' set below and the rate lines still print.
        On Error Resume Next

        Dim loRs As FitsRS
        Dim lvFmt, lvDetail As Object
        Dim lvSumCheck As Decimal = 0
        Dim lvSumCust As Integer = 0

        Dim lvTblCount, lvTblSeats As Integer
        Dim lvRate As Decimal

        'define variables
        lvSumCheck = 0
        lvSumCust = 0
        lvTblCount = 0
        lvTblSeats = 0

        With moPrintForm.vsp

            'Calculate Order Orderpid Count
            .FontSize = 9
            .FontBold = False


            'Total Check Count
            bmADODB.vSQL = "select count(orderpid) as SumOrder, sum(custtotal) as SumCust"
            ' The where condition on t.tblseat drops orders with no matching TblInfo row, because
            ' their tblseat is null, so only orders at tables with seats are counted.
            bmADODB.vSQL &= " from orderh h left join tblinfo t"
            bmADODB.vSQL &= "   on h.tblname = t.tblname"
            bmADODB.vSQL &= " where opdate = " & goFC.QuotDate(pvOPDate)
            bmADODB.vSQL &= "   and t.tblseat > 0"
            loRs = goFC.Execute(bmADODB.vSQL)
            If Not loRs.EOF Then
                ' Appending "" turns a null aggregate into an empty string before ValFS converts
                ' it, which happens when no order matches the date.
                lvSumCheck = bmBase.ValFS(loRs.Item("SumOrder") & "")
                lvSumCust = bmBase.ValFS(loRs.Item("SumCust") & "")
            End If

            ' Uses the same tblseat > 0 filter as the order query above, so the tables in the
            ' denominator are the same tables whose orders were counted.
            bmADODB.vSQL = "Select count(tblname) as TblCount, sum(TblSeat) as TblSeats"
            bmADODB.vSQL &= " From TblInfo "
            bmADODB.vSQL &= " Where tblseat > 0"
            loRs = goFC.Execute(bmADODB.vSQL)
            If Not loRs.EOF Then
                lvTblCount = bmBase.ValFS(loRs.Item("TblCount") & "")
                lvTblSeats = bmBase.ValFS(loRs.Item("TblSeats") & "")
            End If

            '空一行
            .CurrentY += 100

            'Rate
            lvFmt = "<900#^1250#>650;"

            ' Three columns: label, "checks / tables", then the rate. For example, 45 checks over
            ' 15 tables gives "#45 / 15#3.0;" after the label.
            lvDetail = bmBase._T("翻桌率") & "#" & CStr(lvSumCheck) & " / " & CStr(lvTblCount) & "#"
            ' With no seated tables the rate column is left empty, which avoids dividing by zero.
            If lvTblCount > 0 Then
                lvDetail &= bmBase.FormatFS(lvSumCheck / lvTblCount, "0.0") & ";"
            Else
                lvDetail &= ";"
            End If
            ' An empty header is passed, so the rate rows print without column titles; the same
            ' text is then added to the FG lines.
            .AddTable(lvFmt, "", lvDetail)
            moPrintForm.AddFGLine(lvDetail)

            lvDetail = bmBase._T("翻座率") & "#" & CStr(lvSumCust) & " / " & CStr(lvTblSeats) & "#"
            If lvTblSeats > 0 Then
                ' For example, 120 customers over 60 seats gives 2.0, formatted to one decimal
                ' place.
                lvRate = lvSumCust / lvTblSeats
                lvDetail &= bmBase.FormatFS(lvRate, "0.0") & ";"
            Else
                lvDetail &= ";"
            End If
            .AddTable(lvFmt, "", lvDetail)
            moPrintForm.AddFGLine(lvDetail)

            .Paragraph = ""
            moPrintForm.AddFGLine("")

        End With
ErrExit:
        On Error Resume Next
        Exit Sub
ErrHand:
        bmBase.ErrorProc("fmAP301_PrintTORate")
        Resume ErrExit
    End Sub

    '儲值交易日誌
    Private Sub PrintVCardLog(ByVal pvOPDate As Object, ByVal pvStoreID As Object)
        ' Any runtime error jumps to ErrHand, which reports it under "fmAP301_PrintVCardLog" and
        ' leaves through ErrExit.
        On Error GoTo ErrHand

        Dim loRs, loRs1 As FitsRS

        Dim lvFmt, lvTitle, lvDetail As Object
        Dim lvTxnType, lvTxnAmt, lvTxnPoint As Object
        Dim lvTxnDscp As String = ""
        Dim lvCheckAmt As Decimal
        Dim lvTypeAmt As Decimal
        Dim lvCardNo, lvRefCheckNo As Object
        Dim lvLastRefCheckNo As Object

        With moPrintForm.vsp

            .FontSize = 12
            .FontBold = True
            ' When chkNoICtxn is checked, the section heading and the per-transaction lines are
            ' skipped, but the detail loop still runs so the sale total for the summary is
            ' gathered.
            If chkNoICtxn.Checked Then
            Else

                .CurrentY += 200
                .Paragraph = bmBase._T("儲值卡交易明細") & ":"
                moPrintForm.AddFGLine(bmBase._T("儲值卡交易明細") & ":")

                .CurrentY += 100
            End If

            .FontSize = 10
            .FontBold = False

            '標題
            lvFmt = "<1000#^600#>700#<1400;"
            ' Four columns (card, type, amount, check number), matching the four widths in lvFmt.
            lvTitle = bmBase._T("卡號#類別#金額#單號;")

            'Txn Rec
            bmADODB.vSQL = "Select CardNo , TxnType , TxnAmt , TxnPoint, RefCheckNO From VCardLOG "
            bmADODB.vSQL &= " Where TxnDate = " & goFC.QuotDate(pvOPDate)
            bmADODB.vSQL &= "   And TxnDept = " & bmBase.QuotStr(pvStoreID)
            ' Rows are sorted by RefCheckNo so that all rows of one check sit together. The check
            ' lookup below compares each sale row only with the sale row before it, so each check
            ' is added to the sale total once per run of rows.
            bmADODB.vSQL &= " Order by RefCheckNo "
            ' One row per card transaction for the given date and store.
            loRs = goFC.Execute(bmADODB.vSQL)
            If loRs.EOF Then
            Else

                If Not chkNoICtxn.Checked Then
                    .AddTable(lvFmt, "", lvTitle)
                    moPrintForm.AddFGLine(lvTitle)
                End If

                ' Starting with an empty previous check number means the first sale row with a
                ' non-empty check number triggers a check lookup.
                lvLastRefCheckNo = ""
                lvTypeAmt = 0

                Do While Not loRs.EOF

                    lvCardNo = loRs.Item("CardNo") & ""
                    lvTxnType = loRs.Item("TxnType") & ""
                    lvRefCheckNo = loRs.Item("RefCheckNo") & ""
                    lvTxnAmt = bmBase.ValFS(loRs.Item("TxnAmt") & "")
                    lvTxnPoint = bmBase.ValFS(loRs.Item("TxnPoint") & "")
                    ' If the code table has no description for this type, the raw type code is
                    ' shown and compared instead.
                    If Not bmADODB.GetCodeDscp("VCardLogType", lvTxnType, lvTxnDscp) Then lvTxnDscp = lvTxnType

                    lvDetail = lvCardNo & "#"
                    lvDetail &= lvTxnDscp & "#"
                    lvDetail &= lvTxnAmt & "#"
                    lvDetail &= lvRefCheckNo & ";"

                    If Not chkNoICtxn.Checked Then
                        ' The title is passed as the header argument so it can repeat on new
                        ' pages.
                        .AddTable(lvFmt, lvTitle, lvDetail, "", "", True)
                        moPrintForm.AddFGLine(lvDetail)
                    End If

                    'Insert OrderI After this refcheckNo
                    If lvTxnDscp = bmBase._T("售出") And lvRefCheckNo <> lvLastRefCheckNo Then
                        ' Matches check numbers that begin with lvRefCheckNo. Only the CheckAmt of
                        ' the first returned row is used; no match counts as 0.
                        bmADODB.vSQL = "Select * from OCheck where CheckNo like " & bmBase.QuotStr(lvRefCheckNo & "%")
                        loRs1 = goFC.Execute(bmADODB.vSQL)
                        If loRs1.EOF Then
                            lvCheckAmt = 0
                        Else
                            lvCheckAmt = bmBase.ValFS(loRs1.Item("CheckAmt") & "")
                        End If
                        ' lvTypeAmt sums check amounts across all sale runs and replaces the sale
                        ' amount in the summary below.
                        lvTypeAmt += lvCheckAmt

                        ' When the box is checked, only the amount is gathered and the order items
                        ' are not printed.
                        If chkNoICtxn.Checked Then
                        Else
                            bmADODB.vSQL = "Select * From OrderI Where RefCheckNo  like " & bmBase.QuotStr(lvRefCheckNo & "%")
                            loRs1 = goFC.Execute(bmADODB.vSQL)
                            Do While Not loRs1.EOF
                                lvDetail = loRs1.Item("ItemName") & "#"
                                lvDetail &= bmBase.ValFS(loRs1.Item("Qty") & "") & "#"
                                lvDetail &= bmBase.ValFS(loRs1.Item("Price") & "") & ";"


                                ' Item lines use their own three-column format (name, quantity,
                                ' price) with no header, printed under the card row they belong
                                ' to.
                                .AddTable(">1500#800#1400;", "", lvDetail, "", "", True)
                                moPrintForm.AddFGLine(lvDetail)

                                loRs1.MoveNext()
                            Loop
                        End If
                    End If

                    ' Only sale rows update the previous check number. For example, with rows sale
                    ' A, top-up A, sale A in that order, the second sale still sees A as previous,
                    ' so check A is added only once.
                    If lvTxnDscp = bmBase._T("售出") Then lvLastRefCheckNo = lvRefCheckNo
                    loRs.MoveNext()
                Loop

                '空一行
                .CurrentY += 200

            End If

            ' The summary section always prints, even when the detail query returned no rows.
            .FontBold = True
            .FontSize = 12
            .Paragraph = bmBase._T("儲值卡總計") & ":"
            moPrintForm.AddFGLine(bmBase._T("儲值卡總計") & ":")

            '空一行
            .CurrentY += 100
            .FontSize = 10
            .FontBold = False

            ' Four columns: type, count, total amount and points, with numbers right-aligned.
            lvFmt = "^1000#>600#>1000#>800;"
            lvTitle = bmBase._T("交易別#筆數#總金額#點數;")
            .AddTable(lvFmt, "", lvTitle)
            moPrintForm.AddFGLine(lvTitle)

            'Get Result
            bmADODB.vSQL = "Select  TxnType, count(*) as TxnCount ,sum( TxnAmt) as TAmt ,sum( TxnPoint) as TPoint From VCardLOG "
            ' Groups the same date and store rows as the detail query, so the counts match the
            ' lines listed above.
            bmADODB.vSQL &= " Where TxnDate = " & goFC.QuotDate(pvOPDate)
            bmADODB.vSQL &= "   And TxnDept = " & bmBase.QuotStr(pvStoreID)
            bmADODB.vSQL &= " Group by TxnType "
            bmADODB.vSQL &= " Order by TxnType "
            loRs = goFC.Execute(bmADODB.vSQL)
            Do While Not loRs.EOF

                lvTxnType = loRs.Item("TxnType") & ""
                lvTxnAmt = bmBase.ValFS(loRs.Item("tAmt") & "")
                lvTxnPoint = bmBase.ValFS(loRs.Item("TPoint") & "")

                If Not bmADODB.GetCodeDscp("VCardLogType", lvTxnType, lvTxnDscp) Then lvTxnDscp = lvTxnType

                ' For the sale type, the summed TxnAmt is replaced with the total of the linked
                ' check amounts from the detail loop. It stays 0 when the detail query had no
                ' rows.
                If lvTxnDscp = bmBase._T("售出") Then
                    lvTxnAmt = lvTypeAmt
                End If

                lvDetail = lvTxnDscp & "#"
                lvDetail &= bmBase.ValFS(loRs.Item("TxnCount") & "") & "#"
                lvDetail &= lvTxnAmt & "#"
                lvDetail &= lvTxnPoint & ";"

                .AddTable(lvFmt, lvTitle, lvDetail, "", "", True)
                moPrintForm.AddFGLine(lvDetail)

                loRs.MoveNext()
            Loop

            '空一行
            .CurrentY += 200

        End With
ErrExit:
        On Error Resume Next
        Exit Sub
ErrHand:
        bmBase.ErrorProc("fmAP301_PrintVCardLog")
        Resume ErrExit
    End Sub


    Private Sub PrintProdOrder(ByVal pvOPDate As Object)

        ' Errors go to ErrHand, which reports "fmAP301_PrintProdOrder" and resumes at ErrExit.
        On Error GoTo ErrHand

        Dim loRs, loRs2 As FitsRS
        Dim lvFmt As String = ""
        Dim lvDscp As String
        Dim lvDetail As String = ""

        Dim lvTitle As String = ""
        Dim lvRefCheckNo As String = ""

        Dim lvOrderNo As String = ""
        Dim lvStatus As String = ""
        Dim lvAmt, lvPayedAmt As Object

        With moPrintForm.vsp

            .FontSize = 9
            .FontBold = False

            '交易訂單
            bmADODB.vSQL = "Select OrderNo, Status , amt, PayedAmt from PO_H "
            bmADODB.vSQL &= " Where OrderDate = " & goFC.QuotDate(pvOPDate)
            ' Orders whose paytype is 'SO' are left out of both lists.
            bmADODB.vSQL &= "   and paytype <> 'SO'  "
            bmADODB.vSQL &= " Order by orderno "

            loRs = goFC.Execute(bmADODB.vSQL)
            ' The heading and column titles print only when at least one order was placed that
            ' day.
            If Not loRs.EOF Then
                lvFmt = "<1100#>600#>600#<1100;"
                lvTitle = bmBase._T("訂單#金額#訂金#狀態-單號;")

                .CurrentY += 100
                lvDscp = bmBase._T("本日訂單明細")
                .Paragraph = lvDscp
                .AddTable(lvFmt, "", lvTitle)
            End If

            Do While Not loRs.EOF

                lvOrderNo = loRs.Item("OrderNo") & ""
                lvStatus = loRs.Item("Status") & ""
                lvAmt = bmBase.ValFS(loRs.Item("Amt") & "")
                lvPayedAmt = bmBase.ValFS(loRs.Item("PayedAmt") & "")

                lvRefCheckNo = ""
                ' Only the deposit-paid and picked-up statuses look up a linked check. Any other
                ' status prints with no check number after it.
                Select Case lvStatus

                    Case bmBase._T("已付訂")
                        bmADODB.vSQL = "SELECT * "
                        bmADODB.vSQL &= "  FROM ORDERI "
                        bmADODB.vSQL &= "  Where OPDate = " & goFC.QuotDate(pvOPDate)
                        bmADODB.vSQL &= "   AND ItemName = " & bmBase.QuotStr(bmBase._T("訂單訂金"))
                        ' Order items are linked to an order through a Remark of "PO:" plus the
                        ' order number.
                        bmADODB.vSQL &= "   AND Remark = " & bmBase.QuotStr("PO:" & lvOrderNo)
                        loRs2 = goFC.Execute(bmADODB.vSQL)
                        If Not loRs2.EOF Then
                            lvRefCheckNo = loRs2.Item("RefCheckNo") & ""
                            ' Mid from position 7 drops the first six characters of the check
                            ' number. For example, "ABCDEF123" becomes "123".
                            lvRefCheckNo = Mid(lvRefCheckNo, 7)
                        End If

                    Case bmBase._T("已取貨")
                        bmADODB.vSQL = "SELECT * "
                        bmADODB.vSQL &= "  FROM ORDERI "
                        bmADODB.vSQL &= "  Where OPDate = " & goFC.QuotDate(pvOPDate)
                        bmADODB.vSQL &= "   AND ItemName = " & bmBase.QuotStr(bmBase._T("訂單提貨"))
                        bmADODB.vSQL &= "   AND Remark = " & bmBase.QuotStr("PO:" & lvOrderNo)
                        loRs2 = goFC.Execute(bmADODB.vSQL)
                        If Not loRs2.EOF Then
                            lvRefCheckNo = loRs2.Item("RefCheckNo") & ""
                            lvRefCheckNo = Mid(lvRefCheckNo, 7)
                        End If

                End Select

                ' The order number column goes through RightFS with a length of 10.
                lvDetail = bmBase.RightFS(lvOrderNo, 10) & "#"    '20101223
                lvDetail &= lvAmt & "#"
                lvDetail &= lvPayedAmt & "#"
                ' Status and check number are joined with no separator in the last column.
                lvDetail &= lvStatus & lvRefCheckNo
                lvDetail &= ";"

                .AddTable(lvFmt, lvTitle, lvDetail, "", "", True)
                loRs.MoveNext()

            Loop

            '交易訂單
            bmADODB.vSQL = "Select OrderNo, Status  , amt from PO_H "
            ' Lists orders shipping today that were ordered on another day, so orders already
            ' shown in the first list are not repeated here.
            bmADODB.vSQL &= " Where ShipDate = " & goFC.QuotDate(pvOPDate)
            bmADODB.vSQL &= "   and OrderDate <> ShipDate"
            bmADODB.vSQL &= "   and paytype <> 'SO'  "
            bmADODB.vSQL &= " Order by orderno "

            loRs = goFC.Execute(bmADODB.vSQL)
            If Not loRs.EOF Then
                lvFmt = "<1500#>800#<1100;"
                lvTitle = bmBase._T("訂單#金額#狀態-單號;")

                .CurrentY += 100
                lvDscp = bmBase._T("本日訂單提貨")
                .Paragraph = lvDscp
                .AddTable(lvFmt, "", lvTitle)
            End If

            Do While Not loRs.EOF

                lvOrderNo = loRs.Item("OrderNo") & ""
                lvStatus = loRs.Item("Status") & ""
                lvAmt = bmBase.ValFS(loRs.Item("Amt") & "")

                ' Unlike the first list, the pickup item is looked up for every order here,
                ' whatever its status.
                lvRefCheckNo = ""
                '20060229 - add lvRefCheckNo
                bmADODB.vSQL = "SELECT * "
                bmADODB.vSQL &= "  FROM ORDERI "
                bmADODB.vSQL &= "  Where OPDate = " & goFC.QuotDate(pvOPDate)
                bmADODB.vSQL &= "   AND ItemName =  " & bmBase.QuotStr(bmBase._T("訂單提貨"))
                bmADODB.vSQL &= "   AND Remark = " & bmBase.QuotStr("PO:" & lvOrderNo)
                loRs2 = goFC.Execute(bmADODB.vSQL)
                If Not loRs2.EOF Then
                    lvRefCheckNo = loRs2.Item("RefCheckNo") & ""
                    lvRefCheckNo = Mid(lvRefCheckNo, 7)
                End If

                ' The full order number is printed in this list, with no RightFS trimming.
                lvDetail = lvOrderNo & "#"    '20101223
                lvDetail &= lvAmt & "#"
                lvDetail &= lvStatus & lvRefCheckNo
                lvDetail &= ";"

                ' Rows go to vsp only; neither order list adds FG lines.
                .AddTable(lvFmt, lvTitle, lvDetail, "", "", True)
                loRs.MoveNext()
            Loop

        End With
ErrExit:
        On Error Resume Next
        Exit Sub
ErrHand:
        bmBase.ErrorProc("fmAP301_PrintProdOrder")
        Resume ErrExit
    End Sub

#End Region

End Class
