' Prints the daily production and stock summary section of a report for one production date. It
' first checks and repairs that date's PRODRPT rows: it refills zero prices from menuitem, deletes
' rows with a negative price, and warns about duplicate item names. It then totals each quantity
' column times Price and writes every amount twice, once as text on the VSPrinter control
' moPrintForm.vsp and once as a grid line through moPrintForm.AddFGLine. CalcProdDiffAmt supplies
' the price-difference and non-production amounts printed last. Any error is sent to ErrorProc
' with the current step marker and the last SQL, and execution then resumes.
Imports System.Runtime.InteropServices
Imports VSPrinter8Lib.PageOrientationSettings
Imports C1.Win.C1FlexGrid.Classic

Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs its steps in a fixed order: data repairs, then the totals query, then printing. The
    ''' repairs must come first because they change the Price values that every total multiplies by.
    ''' </summary>
    Private Sub DailyProdSum(ByVal pvOPDate As String, ByVal pvStoreID As String)

        '2.7.4.18 Daily product summary report 每日产销报表 :
        ' beggin inv (庫存) + prod amt(生產金額) - trans out(轉出) - (報廢)- (公關) - (試吃)
        '   = sales (產銷額) + net end inv (本日庫存) + prod adjust (盤差額)
        'net end inv(本日庫存) - prod adjust(盤差額) = end inv(庫存)
        'end inv(庫存) - beggin inv (庫存) = prod amt (生產金額) + trans in(轉入) - trans out(轉出) - (報廢)- (公關) - (試吃)

        ' end inv (庫存) - (非生產部門- 生產部門庫存調整) + 進貨 + 轉入 - 轉出 - 報廢
        '        - 試吃 - 零賣
        '        - (非生產部門- 生產部門庫存調整)
        ' = 生產金額 + 調整 + 零賣 - 盤損益
        ' = (柴)銷售
        '
        ' Net End Inv - End Inv = Beggin Inv + Prod Amt - Sales

        On Error GoTo ErrorHandler

        ' One recordset variable is reused for each query in turn; each new Execute result
        ' replaces the previous one.
        Dim loRs As FitsRS

        ' Total of Price for the date, used only to decide whether prices need refilling.
        Dim lnBBAmt As Decimal
        Dim lcParmName As String
        Dim lnSumPCAmt As Decimal
        Dim lnSumBBAmt As Decimal
        Dim lnSumProdAmt As Decimal
        Dim lnSumInAmt As Decimal
        Dim lnSumOutAmt As Decimal
        Dim lnSumODAmt As Decimal
        Dim lnSumGAmt As Decimal
        Dim lnSumTAmt As Decimal
        Dim lnSumAdjustAmt As Decimal
        Dim lnSumNetEndInvAmt As Decimal
        Dim lnSumSaleAmt As Decimal
        Dim lcPrintRptProdType As String
        Dim lnDiffAmt As Decimal    ' 2013/04/10, 價差金額
        Dim lnNotKPAmt As Decimal   ' 2013/04/10, 非生產部門
        Dim lnAdjNotKPAmt As Decimal    ' 2013/04/10, 非生產部門調整
        Dim lnSalesAmt As Decimal, lnProdSales As Decimal
        Dim lcNotKPTypeB As String  ' 2013/05/14, Get NotKPTypeB

        Dim lcProdDate As String
        lcProdDate = pvOPDate

        vSQL = ""
        Dim lcMemo As String
        ' Updated before each stage so the error message shows how far the routine got.
        Dim lcStep As String = "01."


        ' 庫存
        vSQL = "Select sum(Price) as SumAmt "
        vSQL &= "  From PRODRPT "
        vSQL &= "  WHERE ProdDate = " & goFC.QuotDate(lcProdDate)
        loRs = goFC.Execute(vSQL)
        If loRs.EOF = False Then
            ' Appending "" turns a database Null, such as SUM over no rows, into a string before
            ' ValFS parses it.
            lnBBAmt = ValFS(loRs("SumAmt") & "")
        End If


        lcStep = "02."
        ' 2015/09/25, 檢查是否有額度有錯
        If lnBBAmt = 0 Then
            ' On SQLite nothing is repaired; the UPDATE ... FROM join form is only sent to other
            ' database types.
            If goFC.Dscp = DBType.SQLite Then
                ' N/A
            Else
                vSQL = "Update ProdRPT set Price = m.Price1 "
                vSQL &= "  From ProdRPT p inner join menuitem m"
                vSQL &= "  on ( p.ProdDate = " & goFC.QuotDate(lcProdDate)
                vSQL &= "      and p.itemname = m.itemname )"
                ' Joining on RNo limits the update to the rows that matched the date filter in the
                ' join. Each such row gets Price1 from the menuitem with the same itemname.
                vSQL &= "  Where ProdRPT.RNo = p.RNo"
                goFC.Execute(vSQL)
                lcMemo = "補上ProdRPT.Price"
            End If
        End If

        lcStep = "03."
        vSQL = "Select ItemName "
        vSQL &= "  From PRODRPT "
        vSQL &= "  WHERE ProdDate = " & goFC.QuotDate(lcProdDate)
        vSQL &= "    AND Price < 0 "
        loRs = goFC.Execute(vSQL)
        ' Rows with a negative price are first reported in a message and then deleted. The
        ' recordset is closed before the delete is issued.
        If loRs.EOF = False Then
            lcMemo = "生產日報表有負項品項. 會造成產額錯誤. 自動刪除"
            frmMsg.ShowMsg(lcMemo, "", False)
            loRs.Close()

            vSQL = "  Delete From PRODRPT "
            vSQL &= "  WHERE ProdDate = " & goFC.QuotDate(lcProdDate)
            vSQL &= "    AND Price < 0 "
            goFC.Execute(vSQL)
        End If


        lcStep = "04."
        ' 2011/03/11, 檢查 ProdRPT有無同品項
        vSQL = "Select ItemName , count(*) as cc"  ' 2013/07/12 增加cc顯示
        vSQL &= "  From PRODRPT "
        vSQL &= "  WHERE ProdDate = " & goFC.QuotDate(lcProdDate)
        vSQL &= "  group by itemname "
        ' Only names that occur more than once and have a positive total Qty are listed. The rows
        ' are left unchanged, and the user must correct them.
        vSQL &= "  having count(*) > 1 and sum(Qty) > 0 "  ' 2011/03/23, 非負項
        loRs = goFC.Execute(vSQL)
        If loRs.EOF = False Then
            lcMemo = "生產日報表有同名品項. 會造成產額錯誤. 請修改"
            While loRs.EOF = False
                ' Each name is appended on its own line with its row count, for example "ItemA-2".
                lcMemo = lcMemo & vbCrLf & loRs("ItemName") & "-" & loRs("cc")   ' 2013/07/12 增加cc顯示
                loRs.MoveNext()
            End While

            frmMsg.ShowMsg(lcMemo, "", False)
        End If


        lcStep = "05."
        lcParmName = "PrintRptProdType"
        lcPrintRptProdType = ""
        ' When the parameter cannot be read the value falls back to "N"; otherwise the stored
        ' value is uppercased.
        If GetParamValue(lcParmName, lcPrintRptProdType, Nothing) = False Then
            lcPrintRptProdType = "N"
        Else
            lcPrintRptProdType = UCase(lcPrintRptProdType)
        End If


        ' 2013/08/22 Add:
        lcNotKPTypeB = UCase(GetSetting("BK3", "BK0401", "chkNoKPTypeB", "N"))
        lcNotKPTypeB = "Y"  ' 2019/12/05 寫死 Y
        ' 2013/08/22 Add End.

        ' --------------------------------
        ' 列印庫存等等項目 --------------
        ' --------------------------------
        With moPrintForm.vsp
            .FontSize = 11
            .FontBold = 1
            .FontSize = 11
            ' end of setup header

            lcStep = "11."
            ' Prod Amount
            vSQL = " Select Sum(PCQty * Price) as SumPCAmt "
            vSQL &= "  , Sum(BBQty * Price) As SumBBAmt"
            vSQL &= "  , Sum(Qty * Price) As SumProdAmt"
            vSQL &= "  , Sum(InQty * Price) As SumInAmt"
            vSQL &= "  , Sum(OutQty * Price) As SumOutAmt"
            vSQL &= "  , Sum(ODQty * Price) As SumODAmt"
            vSQL &= "  , Sum(GQty  * Price ) As SumGAmt"
            vSQL &= "  , Sum(TQty * Price) As SumTAmt"
            vSQL &= "  , Sum(AdjustQty * Price) As SumAdjustAmt"
            vSQL &= "  , Sum(SaleQty * Price) As SumSaleAmt"
            vSQL &= "  From PRODRPT "
            vSQL &= "  WHERE ProdDate = " & goFC.QuotDate(lcProdDate)

            loRs = goFC.Execute(vSQL)
            ' The zero branch covers a totals query that returns no row, so every amount has a
            ' defined value before printing.
            If loRs.EOF Then
                lnSumBBAmt = 0
                lnSumPCAmt = 0
                lnSumAdjustAmt = 0
                lnSumInAmt = 0
                lnSumOutAmt = 0
                lnSumODAmt = 0
                lnSumProdAmt = 0
                lnSumGAmt = 0
                lnSumTAmt = 0
                lnSumSaleAmt = 0
            Else
                lnSumBBAmt = ValFS(loRs("SumBBAmt") & "")
                lnSumProdAmt = ValFS(loRs("SumProdAmt") & "")
                lnSumInAmt = ValFS(loRs("SumInAmt") & "")
                lnSumOutAmt = ValFS(loRs("SumOutAmt") & "")
                lnSumGAmt = ValFS(loRs("SumGAmt") & "")
                lnSumTAmt = ValFS(loRs("SumTAmt") & "")
                lnSumODAmt = ValFS(loRs("SumODAmt") & "")
                lnSumSaleAmt = ValFS(loRs("SumSaleAmt") & "")
                lnSumPCAmt = ValFS(loRs("SumPCAmt") & "")
                lnSumAdjustAmt = ValFS(loRs("SumAdjustAmt") & "")
            End If

            lcStep = "12."
            lnSumNetEndInvAmt = lnSumBBAmt
            ' 2014/10/31, 修正位置
            .DrawLine(.CurrentX, .CurrentY, .CurrentX + 3400, .CurrentY)
            .Paragraph = ""
            lcMemo = ""   ' 2016/04/19 多印分隔符
            Call moPrintForm.AddFGLine(lcMemo)

            ' Moves the print position up by 200 units so the first amount sits closer to the
            ' rule.
            .CurrentY = .CurrentY - 200
            ' Printer text is right-padded to 10 characters with FixLenRight for column alignment.
            ' The grid copy uses FormatFS without padding.
            .CtlText = "昨日庫存: " & FixLenRight(Format(lnSumBBAmt, gAmtFmt), 10) & vbCrLf
            lcMemo = "昨日庫存: " & FormatFS(lnSumBBAmt, gAmtFmt)
            Call moPrintForm.AddFGLine(lcMemo)
            .Paragraph = "生產金額: " & FixLenRight(Format(lnSumProdAmt, gAmtFmt), 10)
            lcMemo = "生產金額: " & FormatFS(lnSumProdAmt, gAmtFmt)
            Call moPrintForm.AddFGLine(lcMemo)

            ' Movement lines (transfers in and out, scrap, public relations, tasting) appear only
            ' when their total is non-zero. Opening stock, production, sales and closing stock
            ' always print.
            If lnSumInAmt <> 0 Then
                .CtlText = "+ 轉入: " & FixLenRight(Format(lnSumInAmt, gAmtFmt), 10) & vbCrLf
                lcMemo = "+ 轉入: " & FormatFS(lnSumInAmt, gAmtFmt)
                Call moPrintForm.AddFGLine(lcMemo)
            End If

            If lnSumOutAmt <> 0 Then
                .CtlText = "- 轉出: " & FixLenRight(Format(lnSumOutAmt, gAmtFmt), 10) & vbCrLf
                lcMemo = "- 轉出: " & FormatFS(lnSumOutAmt, gAmtFmt)
                Call moPrintForm.AddFGLine(lcMemo)
            End If


            If lnSumODAmt <> 0 Then
                .CtlText = "- 報廢: " & FixLenRight(Format(lnSumODAmt, gAmtFmt), 10) & vbCrLf
                lcMemo = "- 報廢: " & FormatFS(lnSumODAmt, gAmtFmt)
                Call moPrintForm.AddFGLine(lcMemo)
            End If

            If lnSumGAmt <> 0 Then
                .CtlText = "- 公關: " & FixLenRight(Format(lnSumGAmt, gAmtFmt), 10) & vbCrLf
                lcMemo = "- 公關: " & FormatFS(lnSumGAmt, gAmtFmt)
                Call moPrintForm.AddFGLine(lcMemo)
            End If

            If lnSumTAmt <> 0 Then
                .CtlText = "- 試吃: " & FixLenRight(Format(lnSumTAmt, gAmtFmt), 10) & vbCrLf
                lcMemo = "- 試吃: " & FormatFS(lnSumTAmt, gAmtFmt)
                Call moPrintForm.AddFGLine(lcMemo)
            End If

            .Paragraph = "- 產銷額: " & FixLenRight(Format(lnSumSaleAmt, gAmtFmt), 10)
            lcMemo = "- 產銷額: " & FormatFS(lnSumSaleAmt, gAmtFmt)
            Call moPrintForm.AddFGLine(lcMemo)

            ' The stock-count difference is shown with a plus sign and only when non-zero.
            If lnSumAdjustAmt <> 0 Then
                .Paragraph = "+ 盤差額: " & FixLenRight(FormatFS(lnSumAdjustAmt, gAmtFmt), 10)
                lcMemo = "+ 盤差額: " & FormatFS(lnSumAdjustAmt, gAmtFmt)
                Call moPrintForm.AddFGLine(lcMemo)
            End If

            ' Closing stock is the PCQty total, taken directly from the stored counts rather than
            ' computed from the lines above.
            .CtlText = "本日庫存: " & FixLenRight(Format(lnSumPCAmt, gAmtFmt), 10) & vbCrLf
            lcMemo = "本日庫存: " & FormatFS(lnSumPCAmt, gAmtFmt)
            Call moPrintForm.AddFGLine(lcMemo)

            lcStep = "13."
            ' 2013/04/10, 轉入生產部門的金額
            Call CalcProdDiffAmt(lcProdDate, fgTemp, lnSalesAmt, lnProdSales, lnDiffAmt, lnNotKPAmt, lnAdjNotKPAmt)
            If lnDiffAmt <> 0 Then
                .CtlText = "價差金額: " & FormatFS(lnDiffAmt, gAmtFmt) & vbCrLf
                lcMemo = "價差金額: " & FormatFS(lnDiffAmt, gAmtFmt)
                Call moPrintForm.AddFGLine(lcMemo)
            End If

            If lnNotKPAmt <> 0 Then
                .CtlText = "非生產部門: " & FormatFS(lnNotKPAmt, gAmtFmt) & vbCrLf
                lcMemo = "非生產部門: " & FormatFS(lnNotKPAmt, gAmtFmt)
                Call moPrintForm.AddFGLine(lcMemo)
            End If

            If lnAdjNotKPAmt <> 0 Then
                ' Printed in parentheses as a note, separate from the non-production amount above
                ' it.
                .CtlText = "(非生產部門調整:" & FormatFS(lnAdjNotKPAmt, gAmtFmt) & ")" & vbCrLf
                lcMemo = "(非生產部門調整:" & FormatFS(lnAdjNotKPAmt, gAmtFmt) & ")"
                Call moPrintForm.AddFGLine(lcMemo)
            End If

        End With ' end of VSPrinter

        With moPrintForm.vsp
            ' Closes the section with a second rule of the same width.
            .DrawLine(.CurrentX, .CurrentY, .CurrentX + 3400, .CurrentY)
        End With

        ' Exit Sub keeps the normal path from running into the error handler.
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ' The message combines the routine name, step and SQL, for example
        ' "fmAP301_DailyProdSum:03.=Select ItemName ...". Resume Next then continues after the
        ' failing statement, so the report may print with the amounts reached so far.
        Call ErrorProc("fmAP301_DailyProdSum:" & lcStep & "=" & vSQL)
        Resume Next
    End Sub

End Class
