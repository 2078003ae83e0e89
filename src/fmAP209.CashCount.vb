' Counts cash by denomination on one page of the form and prints a count sheet; it also writes
' void-invoice files and resends member card sales data. InitPag2 gives each count button a
' denomination in its Tag and collects the buttons, count boxes and amount boxes into three
' index-aligned lists. CalcCash and cmdCashList_Click walk those lists by index 0 to 9, so
' InitPag2 must run before either of them. Each count button's click passes its own index to
' CalcCash, which fills that row and refreshes txtCashTotal, and the print routine reads the same
' boxes back. CheckVoidInv and ResendDaily_OCard work from the database and files, not from the
' page.
Partial Public Class fmAP209
    Inherits System.Windows.Forms.Form

    Private Sub InitPag2()
        On Error GoTo ErrorHandler

        Dim I As Integer
        Dim vStr1 As String = ""
        Dim vStr2 As String = ""

        ' Under the GB setting only six denominations, 100 down to 1, are used. The last four
        ' buttons get Tag 0, and they and their boxes are hidden. txtAmt5 belongs to the 1 row,
        ' and CalcCash never writes an amount for that row.
        If LLID = "GB" Then
            cmdCount.Text = _T("100元張數")
            cmdCount1.Text = _T("50元張數")
            cmdCount2.Text = _T("20元張數")
            cmdCount3.Text = _T("10元張數")
            cmdCount4.Text = _T("5元張數")
            cmdCount5.Text = _T("1元張數")
            cmdCount.Tag = 100
            cmdCount1.Tag = 50
            cmdCount2.Tag = 20
            cmdCount3.Tag = 10
            cmdCount4.Tag = 5
            cmdCount5.Tag = 1
            cmdCount6.Tag = 0
            cmdCount7.Tag = 0
            cmdCount8.Tag = 0
            cmdCount9.Tag = 0
            cmdCount6.Visible = False
            cmdCount7.Visible = False
            cmdCount8.Visible = False
            cmdCount9.Visible = False
            txtCount6.Visible = False
            txtCount7.Visible = False
            txtCount8.Visible = False
            txtCount9.Visible = False
            txtAmt5.Visible = False
            txtAmt6.Visible = False
            txtAmt7.Visible = False
            txtAmt8.Visible = False
        Else
            ' Otherwise ten slots run from 2000 down to 1. Slot 6 is set to 0, so the loop below
            ' hides it.
            cmdCount.Tag = 2000
            cmdCount1.Tag = 1000
            cmdCount2.Tag = 500
            cmdCount3.Tag = 200
            cmdCount4.Tag = 100
            cmdCount5.Tag = 50
            cmdCount6.Tag = 0
            cmdCount7.Tag = 10
            cmdCount8.Tag = 5
            cmdCount9.Tag = 1
        End If

        ' A control's position in these lists is the row index used everywhere else. The lists are
        ' appended to, not cleared, so this setup should run only once.
        mlstCmd.Add(cmdCount)
        mlstCmd.Add(cmdCount1)
        mlstCmd.Add(cmdCount2)
        mlstCmd.Add(cmdCount3)
        mlstCmd.Add(cmdCount4)
        mlstCmd.Add(cmdCount5)
        mlstCmd.Add(cmdCount6)
        mlstCmd.Add(cmdCount7)
        mlstCmd.Add(cmdCount8)
        mlstCmd.Add(cmdCount9)

        mlstCount.Add(txtCount)
        mlstCount.Add(txtCount1)
        mlstCount.Add(txtCount2)
        mlstCount.Add(txtCount3)
        mlstCount.Add(txtCount4)
        mlstCount.Add(txtCount5)
        mlstCount.Add(txtCount6)
        mlstCount.Add(txtCount7)
        mlstCount.Add(txtCount8)
        mlstCount.Add(txtCount9)

        ' Only nine amount boxes exist, so index 9 (Tag 1 in the non-GB layout) has none. Rows
        ' with Tag 1 never read one, because CalcCash and the print routine skip the amount for
        ' them.
        mlstAmt.Add(txtAmt)
        mlstAmt.Add(txtAmt1)
        mlstAmt.Add(txtAmt2)
        mlstAmt.Add(txtAmt3)
        mlstAmt.Add(txtAmt4)
        mlstAmt.Add(txtAmt5)
        mlstAmt.Add(txtAmt6)
        mlstAmt.Add(txtAmt7)
        mlstAmt.Add(txtAmt8)

        ' Hides every row whose denomination is 0. The Count check keeps index 9 from reading past
        ' the nine amount boxes.
        For I = 0 To 9
            If mlstCmd.Item(I).Tag = 0 Then
                mlstCmd.Item(I).Visible = False
                mlstCount.Item(I).Visible = False
                If I < mlstAmt.Count Then mlstAmt.Item(I).Visible = False
            End If
        Next

ExitPoint:
        On Error Resume Next
        Exit Sub
' Errors are reported through ErrorProc with the routine name, then the routine leaves through
' ExitPoint, which ignores any further errors.
ErrorHandler:
        ErrorProc("InitPag2")
        GoTo ExitPoint
        Resume Next
    End Sub

    ''' <summary>
    ''' Asks for the note count of row pIndex and writes it. It then recomputes that row's amount
    ''' when the denomination is above 1 and rebuilds the grand total from all ten rows. Example:
    ''' Tag 50 with input 3 gives an amount of 150; with 4 also entered on the 1 row, the total is
    ''' 3×50 + 4×1 = 154.
    ''' </summary>
    Public Sub CalcCash(pIndex As Integer)
        On Error GoTo ErrorHandler

        Dim I As Integer
        Dim vStr1 As String = ""
        Dim vStr2 As String = ""
        Dim vSum, vSum2 As Decimal
        Dim vCount As String = ""

        ' Cancelling the keypad leaves every box and the total unchanged.
        If frmNumKey.ShowInput(vCount, _T("請輸入點鈔張數")) = False Then Exit Sub

        mlstCount.Item(pIndex).Text = vCount
        ' Rows with denomination 1 skip the amount box, which index 9 does not have. Their value
        ' still enters the total below.
        If ValFS(mlstCmd.Item(pIndex).Tag) > 1 Then
            vSum = ValFS(vCount) * ValFS(mlstCmd.Item(pIndex).Tag)
            mlstAmt.Item(pIndex).Text = FormatFS(vSum, gAmtFmt)
        End If

        vSum2 = 0
        ' The total is recomputed from every count box rather than adjusted, so re-entering a row
        ' replaces its old contribution. Hidden rows have Tag 0 and add nothing.
        For I = 0 To 9

            vCount = ValFS(mlstCount.Item(I).Text)
            vSum2 += vCount * ValFS(mlstCmd.Item(I).Tag)

        Next

        txtCashTotal.Text = FormatFS(vSum2, gAmtFmt)

ExitPoint:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("CalcCash")
        GoTo ExitPoint
        Resume Next
    End Sub

    ''' <summary>
    ''' Each button passes its own list index, matching the order built in InitPag2.
    ''' </summary>
    Private Sub cmdCount_Click(sender As System.Object, e As System.EventArgs) Handles cmdCount.Click
        CalcCash(0)
    End Sub

    Private Sub cmdCount1_Click(sender As System.Object, e As System.EventArgs) Handles cmdCount1.Click
        CalcCash(1)
    End Sub

    Private Sub cmdCount2_Click(sender As System.Object, e As System.EventArgs) Handles cmdCount2.Click
        CalcCash(2)
    End Sub

    Private Sub cmdCount3_Click(sender As System.Object, e As System.EventArgs) Handles cmdCount3.Click
        CalcCash(3)
    End Sub

    Private Sub cmdCount4_Click(sender As System.Object, e As System.EventArgs) Handles cmdCount4.Click
        CalcCash(4)
    End Sub

    Private Sub cmdCount5_Click(sender As System.Object, e As System.EventArgs) Handles cmdCount5.Click
        CalcCash(5)
    End Sub

    Private Sub cmdCount6_Click(sender As System.Object, e As System.EventArgs) Handles cmdCount6.Click
        CalcCash(6)
    End Sub

    Private Sub cmdCount7_Click(sender As System.Object, e As System.EventArgs) Handles cmdCount7.Click
        CalcCash(7)
    End Sub

    Private Sub cmdCount8_Click(sender As System.Object, e As System.EventArgs) Handles cmdCount8.Click
        CalcCash(8)
    End Sub

    Private Sub cmdCount9_Click(sender As System.Object, e As System.EventArgs) Handles cmdCount9.Click
        CalcCash(9)
    End Sub


    ''' <summary>
    ''' Builds a count sheet with a title, the store and business date, one table row per
    ''' denomination above 0, and the cash total. It then shows the sheet in a preview dialog, and
    ''' each line is also passed to AddFGLine.
    ''' </summary>
    Private Sub cmdCashList_Click(sender As System.Object, e As System.EventArgs) Handles cmdCashList.Click
        On Error GoTo ErrorHandler

        Dim I As Integer
        Dim vStr1 As String = ""
        Dim vStr2 As String = ""
        Dim pvFmt As String
        Dim pvTitle As String
        Dim vPrinter As Object
        Dim frmB As frmVSPBlank
        Dim vRowText As String



        ' The printer name comes from a saved setting. It is applied only when that printer is
        ' installed; otherwise the preview keeps its default device.
        vPrinter = GetSetting("AP7", "KP", "CPrinter", "")
        frmB = New frmVSPBlank
        If frmB.IsPrinterInstalled(vPrinter) Then
            frmB.vsp.Device = vPrinter
        End If


        Me.Cursor = Cursors.WaitCursor

        With frmB.vsp
            ' With this separator, # splits columns and ; ends a row in the table strings below.
            .TableSep = "#;"
            .StartDoc()
            .MarginLeft = 350
            .MarginRight = 350
            .LineSpacing = 150
            .SpaceBefore = 90
            .CurrentY += 200
            .TextAlign = CType(1, VSPrinter8Lib.TextAlignSettings)
            .Paragraph = _T("點鈔表")
            .TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)
            .LineSpacing = 120

            vStr1 = _T("店代號: ") & gStoreID
            .Paragraph = vStr1
            frmB.AddFGLine(vStr1)

            vStr1 = _T("營業日: ") & gOPDate
            .Paragraph = vStr1
            frmB.AddFGLine(vStr1)

            ' Three right-aligned columns for denomination, count and amount, each width given
            ' after its > sign.
            pvFmt = ">1400#>900#>1100;"
            pvTitle = _T("  面 額#數 量 #金 額  ;")

            .AddTable(pvFmt, "", pvTitle)
            frmB.AddFGLine(pvTitle)


            For I = 0 To 9

                If ValFS(mlstCmd.Item(I).Tag) > 0 Then
                    ' The 1 row has no amount box, so its count is printed in the amount column;
                    ' at one per note the count equals the amount.
                    If ValFS(mlstCmd.Item(I).Tag) > 1 Then
                        vRowText = mlstCmd.Item(I).Text & "#"
                        vRowText = vRowText + mlstCount.Item(I).Text & "#"
                        vRowText = vRowText + mlstAmt.Item(I).Text & ";"
                    Else
                        vRowText = mlstCmd.Item(I).Text & "#"
                        vRowText = vRowText + mlstCount.Item(I).Text & "#"
                        vRowText = vRowText + mlstCount.Item(I).Text & ";"
                    End If
                    .AddTable(pvFmt, pvTitle, vRowText, "", "", True)
                    frmB.AddFGLine(vRowText)
                End If
            Next

            ' The total row has two columns, and the second spans the combined width of count and
            ' amount (900 + 1100 = 2000).
            pvFmt = ">1400#>2000;"
            vRowText = _T("點鈔金額#") & txtCashTotal.Text & ";"
            .AddTable(pvFmt, pvTitle, vRowText, "", "", True)
            frmB.AddFGLine(vRowText)

            .FontSize = 10
            .CurrentY += 350
            ' Leaves a blank line for the counting person's signature, then prints the business
            ' date with its weekday and the print time.
            .Paragraph = _T("人員: ____________") + vbCrLf
            .CurrentY += 100
            .Paragraph = _T("營業日: ") & gOPDate & "(" & CWeekDay(gOPDate) & ") " & FormatFS(Now(), "HH:mm")
            .EndDoc()
        End With

        Me.Cursor = Cursors.Default
        frmB.ShowDialog()
ExitPoint:
        On Error Resume Next
        Me.Cursor = Cursors.Default
        ' Reached on both normal and error exit, so the cursor is restored and the preview form
        ' disposed either way.
        If frmB IsNot Nothing Then frmB.Dispose()
        Exit Sub
ErrorHandler:
        ErrorProc("cmdCashList_Click")
        GoTo ExitPoint
        Resume Next
    End Sub


    ''' <summary>
    ''' Writes one void file per voided invoice of this workstation into the Void folder under the
    ''' InvE_Dir setting, named by invoice number. If the setting is missing or the folder does not
    ''' exist, this is logged and nothing else is done.
    ''' </summary>
    Private Sub CheckVoidInv()
        On Error GoTo ErrorHandler

        Dim vErrMsg As String = ""
        Dim vRS As FitsRS
        Dim vSQL As String

        Dim vOPDate As String
        Dim vDelMark As String
        Dim vCheckNo As String
        Dim vInvDate As String
        Dim vBNo As String
        Dim vInvNo As String
        Dim vSendFile As String
        Dim vVoidLine As String
        Dim vFilePOSID As String
        Dim vIO_Dir As String
        Dim vInvDateStr As String

        vIO_Dir = GetSetting("BK3", "IP", "InvE_Dir", "")
        If vIO_Dir = "" Then
            vErrMsg = "CheckVoidInv:備份路徑錯誤(未設定InvE_Dir)"
            WriteLog(vErrMsg)
            Exit Sub
        End If

        If DirExists(vIO_Dir) = False Then
            vErrMsg = "CheckVoidInv:備份路徑錯誤:" & vIO_Dir
            WriteLog(vErrMsg)
            Exit Sub
        End If

        ' Selects voided rows (delmark X) that either have no opdate or have an invoice date equal
        ' to the current business date.
        vSQL = "select * from invoice where (opdate is null or invdate = " & QuotDate(gOPDate) & ")"
        vSQL = vSQL & " and delmark = 'X' "

        vRS = goFC.ExecuteSet(vSQL)
        Do While vRS.EOF = False
            ' Restores the error handler at the top of each record, because the file write below
            ' switches to Resume Next.
            On Error GoTo ErrorHandler

            vOPDate = vRS("opdate") & ""
            vInvDate = vRS("invdate") & ""
            vDelMark = vRS("delmark") & ""
            vCheckNo = vRS("checkno") & ""
            vFilePOSID = vRS("POSID") & ""
            vBNo = vRS("BNo") & ""
            vInvNo = vRS("InvNo") & ""

            ' Invoices recorded under another POS ID are logged and skipped, so each workstation
            ' writes only its own void files.
            If vFilePOSID <> gPOSID Then
                vErrMsg = gPOSID & "_發票號碼:" & vInvNo & "/工作站機號:" & vFilePOSID & "不一致,不產生作廢檔"
                WriteLog(vErrMsg)
                GoTo L_CheckNext1
            End If

            vSendFile = AddBackslash(vIO_Dir, "\") & "Void\" & vInvNo & ".TXT"

            ' An existing file is left as it is, so repeated runs still produce one file per
            ' invoice.
            If FileExists(vSendFile) = True Then
            Else

                ' Write errors are caught by checking Err.Number afterwards, so a failed file is
                ' logged and the loop moves on.
                On Error Resume Next : Err.Number = 0
                vInvDateStr = vInvDate & ","

                ' Line format is the invoice date, today's date as yyyy/MM/dd, the current time as
                ' HH:mm:ss, then BNo, separated by commas.
                vVoidLine = vInvDateStr
                vVoidLine = vVoidLine & FormatFS(Now(), "yyyy/MM/dd") & ","
                vVoidLine = vVoidLine & FormatFS(Now(), "HH:mm:ss") & ","
                vVoidLine = vVoidLine & vBNo

                WriteLog("InvNo:" & vInvNo & "/InvoiceVoid:" & vVoidLine)

                WriteText(vVoidLine, vSendFile)

                If Err.Number <> 0 Then
                    vErrMsg = "寫入電子發票上傳檔案有問題" & vInvNo
                    WriteLog(vErrMsg)
                End If
            End If

L_CheckNext1:

            vRS.MoveNext()
        Loop

ExitPoint:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("CheckVoidInv")
        GoTo ExitPoint
        Resume Next
    End Sub
    ''' <summary>
    ''' Rebuilds C:\CTK\OCardD.txt with the itemised sales of every undeleted check that has a
    ''' non-empty vipno on the given business date. It then sends that data through ProcCTK as
    ''' OCBS/SENDDL. If no such check exists, it returns before sending, after the old file has
    ''' already been deleted.
    ''' </summary>
    Private Sub ResendDaily_OCard(pvOPDate As String)
        On Error GoTo ErrorHandler

        Dim foCN As FitsRS
        Dim foRS As FitsRS
        Dim foRS1 As FitsRS
        Dim vUDT_CTK As UDT_CTK
        Dim vTotalAmt As Decimal
        Dim vItemName As String
        Dim vItemCode As String
        Dim vCheckNo As String
        Dim vSumQTy, vPrice As Decimal

        Dim vTmpFn As String = "OCardD.txt"
        Dim vTmpFile As String = "C:\CTK\" & vTmpFn

        ' Removing the previous file first keeps data from an earlier run out of this one.
        If FileExists(vTmpFile) = True Then
            Kill(vTmpFile)
        End If

        vSQL = "Select checkno from ocheck "
        vSQL = vSQL & " where vipno <> '' "
        vSQL = vSQL & "   and opdate =  " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and delmark <> 'X' "
        vSQL = vSQL & " order by checkno "

        foCN = goFC.Execute(vSQL)
        If foCN.EOF Then Exit Sub

        Dim vDQ As String = """"
        Dim vCheckCount As Integer = 0
        Dim vItemCount As Integer = 0
        Dim vData As String

        Do While foCN.EOF = False

            vData = ""

            vCheckNo = foCN("CheckNo") & ""

            ' Lines are merged by item name and price. Negative prices and groups whose total
            ' quantity is zero or less are left out.
            vSQL = "select itemname  , price , sum( qty ) as sumQty , sum( amt ) as sumAmt from orderi "
            vSQL = vSQL & " where refcheckno = " & QuotStr(vCheckNo)
            vSQL = vSQL & "   and price >= 0 "
            vSQL = vSQL & "   group by itemname , price "
            vSQL = vSQL & " having sum(qty) > 0 "
            vSQL = vSQL & "   order by itemname , price "


            foRS = goFC.Execute(vSQL)
            ' A check with no qualifying lines adds no block, and vData stays empty so no comma
            ' follows it.
            If foRS.EOF Then
                GoTo NxtCheck
            End If

            ' Each check becomes a JSON-style object holding its number as trans_serial and a
            ' detail array of its items. All values are written as quoted strings.
            vData = "{" & vbCrLf & vDQ & "trans_serial" & vDQ & " : " & vDQ & vCheckNo & vDQ & "," & vbCrLf
            vData = vData & vDQ & "detail" & vDQ & " : [" & vbCrLf


            vCheckCount = vCheckCount + 1
            vItemCount = 0

            Do While foRS.EOF = False

                vItemName = foRS("ItemName") & ""
                vSumQTy = ValFS(foRS("SumQTy") & "")
                vTotalAmt = ValFS(foRS("SumAmt") & "")
                vPrice = ValFS(foRS("Price") & "")

                vSQL = "select itemcode from menuitem"
                vSQL = vSQL & " where itemname =  " & QuotStr(vItemName)
                vSQL = vSQL & "   and itemcode <> '' "
                foRS1 = goFC.Execute(vSQL)

                ' The item code falls back to 0000 when the name has no menu entry, and to 9999
                ' when the code found is empty.
                If foRS1.EOF = True Then
                    vItemCode = "0000"
                Else
                    vItemCode = foRS1("ItemCode") & ""
                End If

                If vItemCode = "" Then
                    vItemCode = "9999"
                End If

                vData = vData + "{"
                vData = vData + vDQ & "item_id" & vDQ & " : " + vDQ & vItemCode & vDQ + "," + vbCrLf
                vData = vData + vDQ & "name" & vDQ & " : " + vDQ & vItemName & vDQ & "," & vbCrLf
                vData = vData + vDQ & "quantity" & vDQ & " : " & vDQ & CStr(vSumQTy) & vDQ & "," & vbCrLf
                vData = vData + vDQ & "unit_price" & vDQ & " : " & vDQ & CStr(vPrice) & vDQ & "," & vbCrLf
                vData = vData + vDQ & "sub_total" & vDQ & " : " & vDQ & CStr(vTotalAmt) & vDQ & vbCrLf


                vData = vData + "}"

                ' Moving to the next record before this check lets commas go only between items,
                ' not after the last one.
                foRS.MoveNext()
                If foRS.EOF = False Then
                    vData = vData + ","
                End If

                vData = vData + vbCrLf

            Loop

            vData = vData + "]" & vbCrLf
            vData = vData + "}"

NxtCheck:

            foCN.MoveNext()

            ' A comma separates check objects only when more checks follow and this one produced
            ' text.
            If foCN.EOF = False And vData <> "" Then
                vData = vData + ","
            End If

            ' WriteText runs once per check with that check's fragment, even when the fragment is
            ' empty.
            WriteText(vData, vTmpFile)

        Loop


        vUDT_CTK = New UDT_CTK
        With vUDT_CTK
            .TKAPID = "OCBS"
            .TxnType = "SENDDL"
            .CTK_Request = ""
        End With

        ' A failed send is shown in a message box together with the error text from the request
        ' structure.
        If ProcCTK(vUDT_CTK) = False Then
            frmMsg.ShowMsg("OCARD交易重送失敗:" & vUDT_CTK.ErrorMsg)
        End If


ExitPoint:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("fmBK0209_ResendDaily_OCard")
        GoTo ExitPoint
        Resume Next
    End Sub
End Class
