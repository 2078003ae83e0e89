' Prints a per-department money summary for one production date onto moPrintForm.vsp and copies
' each printed line into the form's grid through AddFGLine. It first sums quantity times Price
' columns from PRODRPT for the department and returns without printing if the tested sums are all
' zero. Otherwise it prints the stock, production, movement, sales and adjustment lines. It then
' runs two queries over orderi joined to prodrpt and prints the price-difference and price-change
' totals. moPrintForm must already be set up before the call, and mvWithKPTypeK decides whether
' K-prefixed departments pass the order filters.
Imports C1.Win.C1FlexGrid


Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    Private Sub DailyProdSumType(pvOPDate As String, pvStoreID As String, pvKPType as String, pvKPTypeName as String )
        ' Any runtime error goes to ErrorProc, which logs under the routine's name and leaves
        ' through L999 without rethrowing, so a partly printed block can remain.
        On Error GoTo ErrorProc

        Dim loRs As FitsRS
        Dim lvLine
        Dim lvProdDate
        Dim lvProdAmt
        Dim lvBBAmt
        Dim lv庫存金額
        Dim lv轉入金額
        Dim lv轉出金額
        Dim lv報廢金額
        Dim lv公關金額
        Dim lv試吃金額
        Dim lv銷售金額
        Dim lv本日庫存
        Dim lv價差金額
        Dim lv變價金額
        Dim lv調整金額

        lvProdDate = pvOPDate

        ' Each sum multiplies a quantity column by Price per row; for example, rows with Qty 3 at
        ' 10 and Qty 2 at 5 give SumProdAmt 40.
        vSQL = " Select Sum(PCQty * Price) as SumPCAmt "
        vSQL = vSQL & "  , Sum(BBQty * Price) As SumBBAmt"
        vSQL = vSQL & "  , Sum(Qty * Price) As SumProdAmt"
        vSQL = vSQL & "  , Sum(InQty * Price) As SumInAmt"
        vSQL = vSQL & "  , Sum(OutQty * Price) As SumOutAmt"
        vSQL = vSQL & "  , Sum(ODQty * Price) As SumODAmt"
        vSQL = vSQL & "  , Sum(GQty  * Price ) As SumGAmt"
        vSQL = vSQL & "  , Sum(TQty * Price) As SumTAmt"
        vSQL = vSQL & "  , Sum(AdjustQty * Price) As SumAdjustAmt"
        vSQL = vSQL & "  , Sum(SaleQty * Price) As SumSaleAmt"
        vSQL = vSQL & "  From PRODRPT "
        vSQL = vSQL & "  WHERE ProdDate = " & goFC.QuotDate(lvProdDate)
        vSQL = vSQL & "    and refKPType = " & QuotStr(pvKPType)
        loRs = goFC.Execute(vSQL)

        ' An aggregate query without GROUP BY returns one row even when nothing matches, with null
        ' sums; the & "" below turns a null field into a string before ValFS.
        If loRs.EOF Then
            lvBBAmt = 0
            lv本日庫存 = 0
            lvProdAmt = 0
            lv轉入金額 = 0
            lv轉出金額 = 0
            lv報廢金額 = 0
            lv試吃金額 = 0
            lv公關金額 = 0
            lv銷售金額 = 0
            lv調整金額 = 0
        Else
            lvBBAmt = ValFS(loRs.Item("SumBBAmt") & "")
            ' lvProdAmt holds the production amount (SumProdAmt) and prints as 生產金額.
            lvProdAmt = ValFS(loRs.Item("SumProdAmt") & "")
            lv轉入金額 = ValFS(loRs.Item("SumInAmt") & "")
            lv轉出金額 = ValFS(loRs.Item("SumOutAmt") & "")
            lv公關金額 = ValFS(loRs.Item("SumGAmt") & "")
            lv試吃金額 = ValFS(loRs.Item("SumTAmt") & "")
            lv報廢金額 = ValFS(loRs.Item("SumODAmt") & "")
            lv銷售金額 = ValFS(loRs.Item("SumSaleAmt") & "")
            lv本日庫存 = ValFS(loRs.Item("SumPCAmt") & "")
            lv調整金額 = ValFS(loRs.Item("SumAdjustAmt") & "")
        End If

        ' The department is skipped only when all nine amounts tested here are zero; lv調整金額 is not
        ' tested, so a department whose only nonzero amount is an adjustment prints nothing.
        If lvBBAmt = 0 And lv銷售金額 = 0 And lv本日庫存 = 0 Then
            If lvProdAmt = 0 And lv轉入金額 = 0 Then
                If lv公關金額 = 0 And lv試吃金額 = 0 And lv報廢金額 = 0 And lv轉出金額 = 0 Then
                    GoTo L999
                End If
            End If
        End If

        ' The 昨日庫存 line prints the BBQty-based sum from the same query rather than a separate
        ' prior-day lookup.
        lv庫存金額 = lvBBAmt

        ' Each label is written twice: padded to width 10 with FixLenRight for vsp, and unpadded
        ' with FormatFS for the grid line.
        With moPrintForm.vsp
            .FontSize = 11 : .FontBold = True : .FontSize = 11
            .DrawLine(.CurrentX, .CurrentY, .CurrentX + 3400, .CurrentY)
            .Paragraph = ""
            lvLine = ""
            ' The grid gets an empty spacer line, and CurrentY is moved back up 200 so the
            ' department header sits close to the rule.
            moPrintForm.AddFGLine(lvLine)
            .CurrentY = .CurrentY - 200
            lvLine = "部門:" & pvKPType & "-" & pvKPTypeName
            .Paragraph = lvLine
            moPrintForm.AddFGLine(lvLine)
            .CtlText = "昨日庫存: " & FixLenRight(Format(lv庫存金額, gAmtFmt), 10) & vbCrLf
            lvLine = "昨日庫存: " & FormatFS(lv庫存金額, gAmtFmt)
            moPrintForm.AddFGLine(lvLine)
            .CtlText = "生產金額: " & FixLenRight(Format(lvProdAmt, gAmtFmt), 10) & vbCrLf
            lvLine = "生產金額: " & FormatFS(lvProdAmt, gAmtFmt)
            moPrintForm.AddFGLine(lvLine)
            ' Movement lines appear only when nonzero, while the production, sales and closing
            ' stock lines are always printed.
            If lv轉入金額 <> 0 Then
                .CtlText = "+ 轉入: " & FixLenRight(Format(lv轉入金額, gAmtFmt), 10) & vbCrLf
                lvLine = "+ 轉入: " & FormatFS(lv轉入金額, gAmtFmt)
                moPrintForm.AddFGLine(lvLine)
            End If
            If lv轉出金額 <> 0 Then
                .CtlText = "- 轉出: " & FixLenRight(Format(lv轉出金額, gAmtFmt), 10) & vbCrLf
                lvLine = "- 轉出: " & FormatFS(lv轉出金額, gAmtFmt)
                moPrintForm.AddFGLine(lvLine)
            End If
            If lv報廢金額 <> 0 Then
                .CtlText = "- 報廢: " & FixLenRight(Format(lv報廢金額, gAmtFmt), 10) & vbCrLf
                lvLine = "- 報廢: " & FormatFS(lv報廢金額, gAmtFmt)
                moPrintForm.AddFGLine(lvLine)
            End If
            If lv公關金額 <> 0 Then
                .CtlText = "- 公關: " & FixLenRight(Format(lv公關金額, gAmtFmt), 10) & vbCrLf
                lvLine = "- 公關: " & FormatFS(lv公關金額, gAmtFmt)
                moPrintForm.AddFGLine(lvLine)
            End If
            If lv試吃金額 <> 0 Then
                .CtlText = "- 試吃: " & FixLenRight(Format(lv試吃金額, gAmtFmt), 10) & vbCrLf
                lvLine = "- 試吃: " & FormatFS(lv試吃金額, gAmtFmt)
                moPrintForm.AddFGLine(lvLine)
            End If
            .Paragraph = "銷售總額: " & FixLenRight(Format(lv銷售金額, gAmtFmt), 10)
            lvLine = "銷售總額: " & FormatFS(lv銷售金額, gAmtFmt)
            moPrintForm.AddFGLine(lvLine)
            .CtlText = "本日庫存: " & FixLenRight(Format(lv本日庫存, gAmtFmt), 10) & vbCrLf
            lvLine = "本日庫存: " & FormatFS(lv本日庫存, gAmtFmt)
            moPrintForm.AddFGLine(lvLine)
            If lv調整金額 <> 0 Then
                ' Unlike the lines above, this vsp text is not padded with FixLenRight.
                .CtlText = "盤差金額: " & FormatFS(lv調整金額, gAmtFmt) & vbCrLf
                lvLine = "盤差金額: " & FormatFS(lv調整金額, gAmtFmt)
                moPrintForm.AddFGLine(lvLine)
            End If
            '------  以下計算 出單價差、變價金額  ------
            vSQL = " Select sum( i.Qty * p.Price - i.Amt ) as sumAmt "  '計算出單金額要跟變動成本對照
            vSQL = vSQL & "   From orderi i left join prodrpt p "
            vSQL = vSQL & "     on (i.itemname = p.itemname and i.opdate = p.proddate ) "
            vSQL = vSQL & " WHERE i.OPDate = " & goFC.QuotDate(lvProdDate)
            ' Keeps rows with a nonnegative price and a nonzero amount, or rows with both price
            ' and amount zero.
            vSQL = vSQL & "   and ( (i.Price >= 0 and i.amt <> 0 ) or (i.Price = 0 and i.amt = 0 ) ) "
            vSQL = vSQL & "   and i.refkptype <> '' "
            vSQL = vSQL & "   and i.refkptype <> 'NI' "
            vSQL = vSQL & "   and i.refkptype <> 'DO'"
            vSQL = vSQL & "   and i.refKPType = " & QuotStr(pvKPType)
            ' Because refKPType must equal pvKPType, these prefix filters only matter when
            ' pvKPType starts with K or R; in that case the query matches nothing.
            If mvWithKPTypeK <> "Y" then
                vSQL = vSQL & "   and left(i.refkptype, 1) <> 'K'"         '部門K依分店設定決定要不要印
            end if
            vSQL = vSQL & "   and left(i.refkptype, 1) <> 'R'"
            ' This query takes price types other than '1'; the next one takes type '1' where the
            ' order price differs from the report price.
            vSQL = vSQL & "   and i.pricetype <> '1'"
            loRs = goFC.Execute(vSQL)
            lv價差金額 = ValFS(loRs.Item("SumAmt") & "")
            If lv價差金額 <> 0 Then
                .CtlText = "價差金額: " & FormatFS(lv價差金額, gAmtFmt) & vbCrLf
                lvLine = "價差金額: " & FormatFS(lv價差金額, gAmtFmt)
                moPrintForm.AddFGLine(lvLine)
            End If

            vSQL = " Select sum( i.Qty * p.Price - i.Amt ) as sumAmt "  '計算出單金額要跟變動成本對照
            vSQL = vSQL & "   From orderi i left join prodrpt p "
            vSQL = vSQL & "     on (i.itemname = p.itemname and i.opdate = p.proddate ) "
            vSQL = vSQL & " WHERE i.OpDate = " & goFC.QuotDate(lvProdDate)
            vSQL = vSQL & "   and ( (i.Price >= 0 and i.amt <> 0 ) or (i.Price = 0 and i.amt = 0 ) ) "
            vSQL = vSQL & "   and i.refkptype <> ''"
            vSQL = vSQL & "   and i.refkptype <> 'NI'"
            vSQL = vSQL & "   and i.refkptype <> 'DO'"
            vSQL = vSQL & "   and i.refKPType = " & QuotStr(pvKPType)
            If mvWithKPTypeK <> "Y" then
                vSQL = vSQL & "   and left(i.refkptype, 1) <> 'K'"         '部門K依分店設定決定要不要印
            end if
            vSQL = vSQL & "   and left(i.refkptype, 1) <> 'R'"
            vSQL = vSQL & "   and i.pricetype = '1' "
            ' Rows with no matching prodrpt row are also dropped here, because comparing with a
            ' null price is never true.
            vSQL = vSQL & "   and i.price <> p.price "
            loRs = goFC.Execute(vSQL)
            lv變價金額 = ValFS(loRs.Item("SumAmt") & "")
            If lv變價金額 <> 0 Then
                .CtlText = "變價金額: " & FormatFS(lv變價金額, gAmtFmt) & vbCrLf
                lvLine = "變價金額: " & FormatFS(lv變價金額, gAmtFmt)
                moPrintForm.AddFGLine(lvLine)
            End If
            '------  以上計算 出單價差、變價金額  ------
            .DrawLine(.CurrentX, .CurrentY, .CurrentX + 3650, .CurrentY)
        End With

' The normal end, the skip path and the error path all leave through this label.
L999:
        On Error Resume Next
        Exit Sub

ErrorProc:
        ErrorProc("fmAP301_DailyProdSumType")
        GoTo L999
        Resume Next
    End Sub


End Class
