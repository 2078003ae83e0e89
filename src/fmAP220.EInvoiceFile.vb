' Regenerates e-invoice text files, reprints e-invoice lists, guards tab changes by accounting
' period, and refunds or cancels card-log payments through ProcCTK after checking that
' C:\CTK\CTK.EXE exists. GenInvFile reads an invoice, its ListNo 0 InvE key/value lines and the
' linked orderh row. It writes one comma-separated header line under the ADD folder of the
' InvE_Dir setting and can append the detail lines; cmdReGenInvFile_Click runs it for each
' selected fgINV row. The void handlers read the current fgVCardLog row, build a UDT_CTK request,
' call ProcCTK and reload the grid. The form-level vSQL, vMsg and mvCheckNo are shared;
' fgVCardLog_Click sets mvCheckNo, which cmdVoidLinePay_Click uses to reselect the row after
' reloading.
Imports C1.Win.C1FlexGrid
Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only once the file for pvInvNo has been written and logged. It stays False when
    ''' the invoice row is missing or any step raises an error, which the handler reports, so no
    ''' error escapes to callers.
    ''' </summary>
    Private Function GenInvFile(pvInvNo) As Object
        On Error GoTo ErrHandler
        ':GenerateInvFile
        Dim dt As FitsRS
        Dim vbCheckNo, vbBNo, vbLoveCode, lsPayType As String
        Dim vbInvHead0, vbSellerID, vTitleAddr As String
        Dim vbTitle, vbAddr As String
        Dim vbData As String
        Dim vbAmt As String
        Dim vbLT As String

        Dim vbInvEDir As String
        Dim vbFileName As String
        Dim vlADDFName As String
        Dim vbCarrierType As String
        Dim vbAmtTax As String '含稅銷貨額
        Dim vbAmtNTax As String '零稅率銷售額
        Dim vl_date1 As String
        Dim vl_date2 As String
        Dim vlFileTime As String
        Dim vlRandom As String
        Dim vlTblName As String
        Dim vlCarNo As String
        Dim vlRet
        Dim vlRemark
        Dim vlCardNo As String
        Dim vlInvPrintType As String   '發票列印類別T70E1  T70E2

        ' Read from the registry section BK3\IP, default empty. Together with gvCustApp it decides
        ' whether the three extra fields and the seller-ID file name are used.
        vlInvPrintType = GetSetting("BK3", "IP", "InvPrintType", "")



        GenInvFile = False
        ' Root output folder; the file is always written into its ADD subfolder.
        vbInvEDir = GetSetting("BK3", "IP", "InvE_Dir", "")

        vSQL = "select * from invoice where invno = " & QuotStr(pvInvNo, False)
        dt = goFC.Execute(vSQL, 0)
        ' With no invoice row, nothing is written and the function returns False.
        If dt.EOF Then
        Else
            vl_date1 = "" '日期
            vl_date2 = "" '時間
            vlFileTime = ""

            vl_date1 = FormatFS(CVDate(dt("InvDate") & ""), "YYYY/MM/DD")
            vlCardNo = dt("Remark") & ""
            vSQL = "Select FileDate From InvE "
            vSQL = vSQL & " Where InvNo = " & QuotStr(pvInvNo, False)
            ' The FileDate of the RANDOM line supplies field 2, the time; if that line is missing
            ' the time field stays empty.
            vSQL = vSQL & "   and LineType = " & QuotStr("Random", False)
            dt = goFC.Execute(vSQL, 0)
            If dt.EOF Then
            Else
                vl_date2 = dt("FileDate") & ""
                vlFileTime = FormatFS(vl_date2, "HH:mm:SS")
            End If


            vSQL = "select * from inve "
            vSQL = vSQL & " where invno = " & QuotStr(pvInvNo, False)
            ' ListNo 0 rows are header key/value pairs, where LineType names the field and
            ' LineText holds its value. A later row with the same type overwrites an earlier one,
            ' and unknown types are ignored.
            vSQL = vSQL & "   and ListNo = 0 "
            dt = goFC.Execute(vSQL, 0)

            vbLoveCode = ""
            vlCarNo = ""
            vbCheckNo = ""
            vlRandom = ""
            vbBNo = ""
            lsPayType = ""
            vbAmt = ""
            vbAmtTax = ""
            vbAmtNTax = ""
            vbCarrierType = ""

            Do Until dt.EOF()
                vbLT = dt("LineType") & ""
                ' Uppercased so that matching ignores the stored case of LineType.
                vbLT = UCase(vbLT)

                Select Case vbLT
                    Case "CHECKNO"
                        vbCheckNo = dt("LineText") & ""
                    Case "CARRIERCODE"
                        vlCarNo = dt("LineText") & ""
                    Case "CARRIERTYPE"
                        vbCarrierType = dt("LineText") & ""
                    Case "LOVECODE"
                        vbLoveCode = dt("LineText") & ""
                    Case "RANDOM"
                        vlRandom = dt("LineText") & ""
                    Case "BNO"
                        vbBNo = dt("LineText") & ""
                    Case "INVPAYTYPE"
                        lsPayType = dt("LineText") & ""
                    Case "InvAmt"
                        vbAmt = dt("LineText") & ""
                    Case "INVPRETAXAMT"
                        vbAmtTax = dt("LineText") & ""
                    Case "NTAMT"
                        vbAmtNTax = dt("LineText") & ""
                    Case "INVAMT"
                        vbAmt = dt("LineText") & ""
                End Select
                dt.MoveNext()
            Loop

            vSQL = "select * from orderh "
            ' The check number found above links the invoice to its order; when no CHECKNO line
            ' exists, the query looks for an empty checkno.
            vSQL = vSQL & " where checkno =" & QuotStr(vbCheckNo, False)

            dt = goFC.Execute(vSQL, 0)
            If dt.EOF Then
                vlTblName = ""
            Else
                vlTblName = dt("TblName") & ""
            End If

            ' Field 13 keeps the order's TblName only when its last character is 入, 費 or 收;
            ' otherwise, or with no order row, it is empty.
            Select Case RightFS(vlTblName, 1)
                Case "入", "費", "收"
                    vlTblName = vlTblName
                Case Else
                    vlTblName = ""
            End Select

            ' Fields in order: date, time, check no, BNo, carrier code, love code, random code,
            ' pre-tax amount, tax, total, pay type, carrier type, table name, zero-rate amount,
            ' which makes 14 before any extra fields.
            vlRet = ""
            vlRet = vl_date1
            vlRet = vlRet & "," & vlFileTime
            vlRet = vlRet & "," & vbCheckNo
            vlRet = vlRet & "," & vbBNo
            vlRet = vlRet & "," & vlCarNo
            vlRet = vlRet & "," & vbLoveCode
            vlRet = vlRet & "," & vlRandom
            vlRet = vlRet & "," & ValFS(vbAmtTax)
            ' Tax field: when the zero-rate amount equals the total, tax is the total minus the
            ' pre-tax amount; otherwise the zero-rate amount is subtracted as well. Example: total
            ' 1050, pre-tax 1000, zero-rate 0 gives 50; total 500, pre-tax 500, zero-rate 500
            ' takes the first branch and gives 0.
            If ValFS(vbAmtNTax) = ValFS(vbAmt) Then
                vlRet = vlRet & "," & (ValFS(vbAmt) - ValFS(vbAmtTax))
            Else
                vlRet = vlRet & "," & (ValFS(vbAmt) - ValFS(vbAmtTax)) - ValFS(vbAmtNTax)
            End If
            vlRet = vlRet & "," & vbAmt
            vlRet = vlRet & "," & lsPayType
            vlRet = vlRet & "," & vbCarrierType
            vlRet = vlRet & "," & vlTblName

            ' Field 14 is written as the raw LineText, while fields 8 and 9 are numbers passed
            ' through ValFS.
            vlRet = vlRet & "," & vbAmtNTax
            vbInvHead0 = ""
            vbSellerID = ""
            vbTitle = ""
            vbAddr = ""
            vTitleAddr = ""
            vlADDFName = ""
            vbFileName = ""
            vbFileName = pvInvNo
            ' Default output path is <InvE_Dir>\ADD\<invno>.txt.
            vlADDFName = AddBackslash(vbInvEDir, "\") & "ADD\" & pvInvNo & ".txt"
            ' Only DRAVORIA with T70E2 adds seller ID, seller name/address and a card remark, and
            ' names the file <last 8 of InvHead1>_<invno>_<store>.txt instead of <invno>.txt.
            If (gvCustApp = "DRAVORIA") And vlInvPrintType = "T70E2" Then
                ' A missing parameter leaves its field empty instead of failing.
                If GetParamValue("InvHead0", vbInvHead0, Nothing) = False Then
                    vbInvHead0 = ""
                End If

                If GetParamValue("InvHead1", vbSellerID, Nothing) = False Then
                    vbSellerID = ""
                Else
                    ' Only the last 8 characters of InvHead1 are kept, and they go into the file
                    ' name only, not into a field.
                    vbSellerID = RightFS(vbSellerID, 8)
                End If

                If GetParamValue("InvHead2", vbTitle, Nothing) = False Then
                    vbTitle = ""
                End If

                If GetParamValue("InvHead3", vbAddr, Nothing) = False Then
                    vbAddr = ""
                End If

                ' Title and address are joined and uppercased, then cut before the first TEL, so a
                ' phone number is dropped: "SHOP A TEL 123" becomes "SHOP A ". Because the text is
                ' uppercased first, a lowercase tel is cut too.
                vTitleAddr = UCase(vbTitle & vbAddr)

                If InStr(1, vTitleAddr, "TEL") <> 0 Then
                    vTitleAddr = LeftFS(vTitleAddr, InStr(1, vTitleAddr, "TEL") - 1)
                End If

                vlRet = vlRet & "," & vbInvHead0
                vlRet = vlRet & "," & vTitleAddr

                vlRemark = ""
                ' A Remark beginning with C/N is treated as a card number and only its last four
                ' characters are kept; for example, C/N0000111122223333 gives 信用卡號:3333.
                If LeftFS(vlCardNo, 3) = "C/N" Then
                    vlRemark = "信用卡號:" & RightFS(vlCardNo, 4)
                End If

                vlRet = vlRet & "," & vlRemark
                vbFileName = vbSellerID & "_" & pvInvNo & "_" & gStoreID
                vlADDFName = AddBackslash(vbInvEDir, "\") & "ADD\" & vbFileName & ".txt"

            End If

            ' An existing file is deleted first so that regeneration starts fresh; the detail loop
            ' below writes further lines to this same path.
            If FileExists(vlADDFName) Then Kill(vlADDFName)
            WriteText(vlRet, vlADDFName, Nothing)


            ' With gvInvE_D set to Y, each InvE line with ListNo above 0 is written after the
            ' header in listno, rno order, passed through trimInvEStr.
            If gvInvE_D = "Y" Then
                vSQL = "Select * From InvE "
                vSQL = vSQL & " Where InvNo = " & QuotStr(pvInvNo, False)
                vSQL = vSQL & "   and ListNo > 0 "
                vSQL = vSQL & " order by listno , rno "

                dt = goFC.Execute(vSQL, 0)
                Do Until dt.EOF()

                    vlRet = dt("LineText") & ""
                    vlRet = trimInvEStr(vlRet)
                    WriteText(vlRet, vlADDFName, Nothing)

                    dt.MoveNext()
                Loop
            End If

            vbData = vlADDFName
            ' The written path is shown on lblMsg and recorded in the application log.
            DisplblMsg(lblMsg, vbData, 0)

            WriteAPLog(App.EXEName, "重新產生電子發票交易檔", vbData, Nothing)

            GenInvFile = True
        End If

ExitSub:
        On Error Resume Next
        Exit Function

' Errors are reported as fmBK0220_GenInvFile, and the function exits with its current return
' value, which is False unless the final step was reached.
ErrHandler:
        ErrorProc("fmBK0220_GenInvFile")
        Resume ExitSub
        Resume Next

    End Function

    ''' <summary>
    ''' Regenerates files for every selected fgINV row, skipping header row 0. The form is disabled
    ''' meanwhile, and ExitSub re-enables it and restores the cursor even after an error.
    ''' </summary>
    Private Sub cmdReGenInvFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReGenInvFile.Click
        On Error GoTo ErrHandler
        Dim vlInvNo As String
        Dim vl As Integer

        If fgINV.Rows > 1 Then

            Me.Cursor = Cursors.WaitCursor
            Me.Enabled = False

            vlInvNo = ""
            For vl = 1 To fgINV.Rows - 1
                If fgINV.IsSelected(vl) = True Then
                    vlInvNo = fgINV.Item(vl, FGInv_InvNo)
                    GenInvFile(vlInvNo)
                    ' Lets pending window messages run between invoices.
                    DoEvents()
                End If
            Next vl

        End If
ExitSub:
        On Error Resume Next
        Me.Enabled = True
        Me.Cursor = Cursors.Default
        Exit Sub

ErrHandler:
        ErrorProc("fmAP220_cmdReGenInvFile_Click")
        Resume ExitSub
        Resume Next

    End Sub

    ''' <summary>
    ''' Prints the e-invoice list for the current fgINV row only; print types other than T70E2 are
    ''' refused with a message.
    ''' </summary>
    Private Sub cmdPrintInvEList2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrintInvEList2.Click
        On Error GoTo ErrHandler
        Dim vlInvNo As String
        Dim vlRow As Integer
        Dim lsMsg As String = ""
        Dim lsSQL As String
        Dim lsPrintDateTime As String = ""
        Dim lsFileDate As String
        Dim dr As FitsRS
        Dim loInvPrn As InvPrinter
        Dim InvEL As List(Of String)

        vlRow = fgINV.Row
        If vlRow >= 1 Then
            vlInvNo = fgINV.Item(fgINV.Row, FGInv_InvNo)

            lsFileDate = ""
            ' The invoice's FileDate, formatted with seconds, goes to the printer; it stays empty
            ' if the invoice row is missing.
            lsSQL = "select filedate from invoice where invno = " & QuotStr(vlInvNo, False)
            dr = goFC.ExecuteSet(lsSQL)
            If dr.EOF = False Then
                lsFileDate = FormatFS(dr("filedate"), "yyyy/MM/dd HH:mm:ss")
            End If


            loInvPrn = New InvPrinter
            InvEL = New List(Of String)
            ' getInvData fills loInvPrn, including the print type and the carrier and love codes,
            ' and fills the InvEL lines that the print calls consume.
            getInvData(vlInvNo, loInvPrn, InvEL)
            Select Case loInvPrn.InvPrintType
                Case "T70E2"
                    ' A carrier code or a love code selects the carrier print; otherwise the plain
                    ' list is printed.
                    If loInvPrn.CarrierCode <> "" Or loInvPrn.LoveCode <> "" Then
                        loInvPrn.PrintInvCarrier(InvEL, lsFileDate)
                    Else
                        loInvPrn.PrintInvEList2(InvEL, "", lsFileDate)
                    End If
                Case Else
                    lsMsg = _T("AP7發票模組不支援:", "") & loInvPrn.InvPrintType
                    frmMsg.ShowMsg(lsMsg, "", False)
            End Select
        End If
ExitSub:
        On Error Resume Next
        Exit Sub

ErrHandler:
        ErrorProc("cmdPrintInvEList2_Click")
        Resume ExitSub
        Resume Next

    End Sub

    ''' <summary>
    ''' When SelectedIndex is 0, blocks the tab change for processing dates in closed periods by
    ''' setting e.Cancel. The two checks run independently, so two messages can appear.
    ''' </summary>
    Private Sub TabPage_SelectedIndexChanging(ByVal sender As Object, ByVal e As C1.Win.C1Command.SelectedIndexChangingEventArgs) Handles TabPage.SelectedIndexChanging
        On Error GoTo ErrHandler
        Dim vlIdx As Integer
        Dim lsMsg As String
        Dim lsDate As String
        Dim vlMonth As Integer
        Dim vlModify As Boolean


        vlIdx = TabPage.SelectedIndex
        lsDate = txtProcDate.Text
        ' Today's month, taken from positions 6-7 of yyyy/MM/dd, picks the rule: even months use
        ' the strict rule, and odd months set vlModify to True.
        vlMonth = Val(Mid(FormatFS(Date.Today, "yyyy/MM/dd"), 6, 2))
        If vlMonth Mod 2 = 0 Then
            vlModify = False
        Else
            vlModify = True
        End If
        Select Case vlIdx
            Case 0
                ' An mvLastDayUpdate of 0 disables this check. DateDiff counts month boundaries,
                ' so a date two or more months back is refused. A date in the previous month is
                ' refused once today's day passes mvLastDayUpdate; for example, with a limit of 5,
                ' it is refused on the 6th.
                If mvLastDayUpdate > 0 Then
                    If DateDiff("m", lsDate, Date.Today) > 1 Then
                        lsMsg = _T("無法調整歷史帳務", "")
                        frmMsg.ShowMsg(lsMsg, "", False)
                        e.Cancel = True
                    ElseIf DateDiff("m", lsDate, Now) = 1 Then 'N월 조정 N-1일까지
                        If Date.Today.Day > mvLastDayUpdate Then
                            lsMsg = _T("無法調整前月帳務", "")
                            frmMsg.ShowMsg(lsMsg, "", False)
                            e.Cancel = True
                        End If
                    End If
                End If
                ' An mvLastModifyDay of 0 disables this check.
                If mvLastModifyDay > 0 Then
                    If vlModify = False Then
                        ' In an even month, anything more than one month back is refused, and the
                        ' previous month stays open whatever the day.
                        If DateDiff("m", lsDate, Now) > 1 Then
                            lsMsg = _T("無法調整前期帳務", "")
                            frmMsg.ShowMsg(lsMsg, "", False)
                            e.Cancel = True
                        End If
                    Else
                        ' In an odd month, current or later dates pass; one or two months back
                        ' pass only up to day mvLastModifyDay; three or more are refused. Example:
                        ' with a limit of 10, a date two months back is accepted on the 8th and
                        ' refused on the 12th.
                        If DateDiff("m", lsDate, Now) <= 0 Then

                        ElseIf DateDiff("m", lsDate, Now) < 3 Then '1월, 2월 ==> 1월에 2번 수정가능
                            If Date.Today.Day > mvLastModifyDay Then
                                lsMsg = _T("無法調整前期帳務", "")
                                frmMsg.ShowMsg(lsMsg, "", False)
                                e.Cancel = True
                            End If
                        Else '3월부터 시작 2월에 조정가능
                            lsMsg = _T("無法調整前期帳務", "")
                            frmMsg.ShowMsg(lsMsg, "", False)
                            e.Cancel = True
                        End If
                    End If
                End If
        End Select

ExitSub:
        On Error Resume Next
        Exit Sub

ErrHandler:
        ErrorProc("TabPage_SelectedIndexChanging")
        Resume ExitSub
        Resume Next

    End Sub

    ''' <summary>
    ''' Refunds the selected fgVCardLog row. The checks run in order (remark prefix, PAYMENT type,
    ''' non-zero amount, CTK.EXE present), and any failure exits without a refund or a reload.
    ''' </summary>
    Private Sub cmdVoidLinePay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVoidLinePay.Click
        On Error GoTo ErrHandler
        Dim vlRow As Integer
        Dim vlRemark As String
        Dim vlTxnType As String
        Dim vlTknNo As String
        Dim vlCheckNo As String
        Dim vlTxnAmt As Decimal
        Dim vlMsg As String
        Dim vlCTK As UDT_CTK
        Dim dr As FitsRS
        Dim vlIsCKLP As Boolean '創科的linepay
        vlRow = fgVCardLog.Row

        If vlRow < 1 Or vlRow > fgVCardLog.Rows - 1 Then Exit Sub
        vlRemark = fgVCardLog.Item(vlRow, fgVCardLog_Remark)
        vlTknNo = fgVCardLog.Item(vlRow, fgVCardLog_CardNo)
        vlTxnType = fgVCardLog.Item(vlRow, fgVCardLog_TxnType)
        vlTxnAmt = Val(fgVCardLog.Item(vlRow, fgVCardLog_TxnAmt))
        vlCheckNo = fgVCardLog.Item(vlRow, fgVCardLog_CheckNo)

        vlIsCKLP = False
        ' If a PayType code has Dscp LINECK or 創科支付, the refund is sent as CKLP with the amount
        ' first in the request; otherwise it is sent as LPAY with the card token first.
        vSQL = "Select * from xxCode Where CodeType = 'PayType' and (  Dscp = 'LINECK' or Dscp = '創科支付' ) "
        dr = goFC.ExecuteSet(vSQL)
        If dr.EOF = False Then vlIsCKLP = True

        ' Only DRADAVEX asks for confirmation before refunding.
        If gvCustApp = "DRADAVEX" Then
            vlMsg = "單號:" & vlCheckNo & vbCrLf & "金額:" & vlTxnAmt
            vlMsg = vlMsg & "確定要退款?"
            If frmSure.ShowMsg(vlMsg, "", True) = False Then Exit Sub
        End If

        ' Only the first four characters matter, compared case-insensitively.
        Select Case UCase(LeftFS(vlRemark, 4))
            Case "LPAY", "CKLP"

            Case Else
                vMsg = "並非LinePay交易"
                frmMsg.ShowMsg(vMsg, "", False)
                Exit Sub
        End Select

        ' Refunds apply only to PAYMENT rows, compared case-insensitively.
        If UCase(vlTxnType) <> "PAYMENT" Then
            vlMsg = "並非付款交易"
            frmMsg.ShowMsg(vlMsg, "", False)
            Exit Sub
        End If

        ' A zero amount is refused before the CTK.EXE installation is checked.
        If vlTxnAmt = 0 Then
            vlMsg = "退款金額為零"
            frmMsg.ShowMsg(vlMsg, "", False)
            Exit Sub
        ElseIf FileExists("C:\CTK\CTK.EXE") = False Then
            vlMsg = "未安裝C:\CTK\CTK.exe"
            frmMsg.ShowMsg(vlMsg, "", False)
            Exit Sub
        End If

        vlCTK = New UDT_CTK
        vlCTK.TKAPID = "LPAY"
        vlCTK.TxnType = "REFUND" '退款
        vlCTK.CTK_Request = vlTknNo & "," & vlTxnAmt
        vlCTK.TxnAmt = vlTxnAmt
        vlCTK.TKNo = vlTknNo
        vlCTK.CheckNo = vlCheckNo

        If vlIsCKLP Then
            vlCTK.TKAPID = "CKLP"
            vlCTK.CTK_Request = vlTxnAmt & "," & vlTknNo
        End If


        ' On failure, the handler's ErrorMsg is shown and the grid is left as it was.
        If ProcCTK(vlCTK, False) = False Then
            vlMsg = vlCTK.ErrorMsg

            frmMsg.ShowMsg(vlMsg, "", False)
            Exit Sub
        End If

        '更新交易記錄
        vSQL = " Select RNo, RefCheckNo, TxnType, CardNo, "
        vSQL = vSQL & "    TxnAmt, TxnPoint,"
        vSQL = vSQL & "    POSID , UserID, Remark, FileDate, TxnDept, TxnDate "
        vSQL = vSQL & " From VCardLog "
        ' This handler reloads the card log for gOPDate, whereas the 12CM and PASS handlers use
        ' txtProcDate.
        vSQL = vSQL & "   Where TxnDate = " & QuotDate(gOPDate, "")
        vSQL = vSQL & "   Order By RNo "
        FGLoad(fgVCardLog, vSQL)

        ' After reloading, the row for mvCheckNo (set by fgVCardLog_Click) is searched for in
        ' column 1 and scrolled to the top. Check numbers of six characters or fewer are not
        ' looked up.
        If Len(mvCheckNo) > 6 Then
            vlRow = fgVCardLog.FindRow(mvCheckNo, 0, 1)
            If vlRow > 0 Then
                fgVCardLog.Row = vlRow
                fgVCardLog.TopRow = fgVCardLog.Row
            End If
        End If


ExitSub:
        On Error Resume Next
        Exit Sub

ErrHandler:
        ErrorProc("fmAP220_cmdVoidLinePay_Click")
        Resume ExitSub
        Resume Next

    End Sub

    ''' <summary>
    ''' Cancels the selected row through the 12CM handler. It does not check the remark, type or
    ''' amount, but always asks for confirmation.
    ''' </summary>
    Private Sub cmdVoid12CM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVoid12CM.Click
        On Error GoTo ErrHandler
        Dim vlRow As Integer
        Dim vlTknNo As String
        Dim vlCheckNo As String
        Dim vlTxnAmt As Decimal
        Dim vlMsg As String
        Dim vlCTK As UDT_CTK
        vlRow = fgVCardLog.Row

        If vlRow < 1 Or vlRow > fgVCardLog.Rows - 1 Then Exit Sub
        vlTknNo = fgVCardLog.Item(vlRow, fgVCardLog_CardNo)
        vlTxnAmt = Val(fgVCardLog.Item(vlRow, fgVCardLog_TxnAmt))
        vlCheckNo = fgVCardLog.Item(vlRow, fgVCardLog_CheckNo)

        If FileExists("C:\CTK\CTK.EXE") = False Then
            vlMsg = "未安裝C:\CTK\CTK.exe"
            frmMsg.ShowMsg(vlMsg, "", False)
            Exit Sub
        End If

        vlMsg = "單號:" & vlCheckNo & vbCrLf & "金額:" & vlTxnAmt & vbCrLf
        vlMsg = vlMsg & "確定要沖正?"
        If frmSure.ShowMsg(vlMsg, "", True) = False Then Exit Sub

        ' 12CM takes the request as written: "<card>,<amount>,<check>".
        vlCTK = New UDT_CTK
        vlCTK.TKAPID = "12CM"
        vlCTK.TxnType = "CANCEL" '沖正
        vlCTK.CTK_Request = vlTknNo & "," & vlTxnAmt & "," & vlCheckNo
        vlCTK.TxnAmt = vlTxnAmt
        vlCTK.TKNo = vlTknNo
        vlCTK.CheckNo = vlCheckNo

        If ProcCTK(vlCTK, False) = False Then
            vlMsg = vlCTK.ErrorMsg
            frmMsg.ShowMsg(vlMsg, "", False)
            Exit Sub
        End If

        ' msSQLVCARDLOG supplies the select list, and rows are reloaded for txtProcDate.
        vSQL = msSQLVCARDLOG
        vSQL = vSQL & "   Where TxnDate = " & QuotDate(txtProcDate.Text, "")
        vSQL = vSQL & "   Order By RNo "
        FGLoad(fgVCardLog, vSQL)

ExitSub:
        On Error Resume Next
        Exit Sub

ErrHandler:
        ErrorProc("fmAP220_cmdVoid12CM_Click")
        Resume ExitSub
        Resume Next

    End Sub

    ''' <summary>
    ''' Refunds rows whose remark starts with PASS, using the same checks as cmdVoidLinePay_Click
    ''' but with no confirmation prompt.
    ''' </summary>
    Private Sub cmdVoidIPASS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVoidIPASS.Click
        On Error GoTo ErrHandler
        Dim vlRow As Integer
        Dim vlRemark As String
        Dim vlTxnType As String
        Dim vlTknNo As String
        Dim vlCheckNo As String
        Dim vlTxnAmt As Decimal
        Dim vlMsg As String
        Dim vlCTK As UDT_CTK
        vlRow = fgVCardLog.Row

        ' Columns as in cmdVoidLinePay: 8 Remark ("PASS:<TxnID>"), 3 CardNo, 2 TxnType, 4 TxnAmt,
        ' 1 RefCheckNo.
        If vlRow < 1 Or vlRow > fgVCardLog.Rows - 1 Then Exit Sub
        vlRemark = fgVCardLog.Item(vlRow, fgVCardLog_Remark)
        vlTknNo = fgVCardLog.Item(vlRow, fgVCardLog_CardNo)
        vlTxnType = fgVCardLog.Item(vlRow, fgVCardLog_TxnType)
        vlTxnAmt = Val(fgVCardLog.Item(vlRow, fgVCardLog_TxnAmt))
        vlCheckNo = fgVCardLog.Item(vlRow, fgVCardLog_CheckNo)

        If UCase(LeftFS(vlRemark, 4)) <> "PASS" Then
            vlMsg = "並非IPASS交易"
            frmMsg.ShowMsg(vlMsg, "", False)
            Exit Sub
        End If

        If UCase(vlTxnType) <> "PAYMENT" Then
            vlMsg = "並非付款交易"
            frmMsg.ShowMsg(vlMsg, "", False)
            Exit Sub
        End If

        If vlTxnAmt = 0 Then
            vlMsg = "退款金額為零"
            frmMsg.ShowMsg(vlMsg, "", False)
            Exit Sub
        ElseIf FileExists("C:\CTK\CTK.EXE") = False Then
            vlMsg = "未安裝C:\CTK\CTK.exe"
            frmMsg.ShowMsg(vlMsg, "", False)
            Exit Sub
        End If

        ' The payment's transaction id follows "PASS:" in the remark.
        vlCTK = New UDT_CTK
        vlCTK.TKAPID = "PASS"
        vlCTK.TxnType = "REFUND" '退款
        ' Mid from position 6 skips the five-character prefix; for example, remark PASS:T123 and
        ' amount 50 give the request T123,50.
        vlCTK.CTK_Request = Mid(vlRemark, 6) & "," & vlTxnAmt
        vlCTK.TxnAmt = vlTxnAmt
        vlCTK.TKNo = vlTknNo
        vlCTK.CheckNo = vlCheckNo

        If ProcCTK(vlCTK, False) = False Then
            vlMsg = vlCTK.ErrorMsg
            frmMsg.ShowMsg(vlMsg, "", False)
            Exit Sub
        End If

        vSQL = msSQLVCARDLOG
        vSQL = vSQL & "   Where TxnDate = " & QuotDate(txtProcDate.Text, "")
        vSQL = vSQL & "   Order By RNo "
        FGLoad(fgVCardLog, vSQL)

ExitSub:
        On Error Resume Next
        Exit Sub

ErrHandler:
        ErrorProc("fmAP220_cmdVoidIPASS_Click")
        Resume ExitSub
        Resume Next

    End Sub

    ''' <summary>
    ''' Refunds the LPAY payment for psCheckNo on psOPDate. Returns True when no such payment exists
    ''' or its amount is zero, since there is nothing to void, and False when ProcCTK fails or an
    ''' error is saved through ErrorSave.
    ''' </summary>
    Private Function Void_LinePayment(ByVal psOPDate As String, ByVal psCheckNo As String) As Boolean
        On Error GoTo ErrHandler
        ':Void_LinePayment
        Dim dt As FitsRS
        Dim vlRNo As Integer
        Dim vlAmt As Decimal
        Dim vlErrMessage, vlTknNo, lsSQL As String
        Dim vlCTK As UDT_CTK

        Void_LinePayment = False

        lsSQL = "select * from  vcardlog"
        lsSQL = lsSQL & " where txndate = " & goFC.QuotDate(psOPDate)
        lsSQL = lsSQL & " and refcheckno = " & QuotStr(psCheckNo, False)
        lsSQL = lsSQL & " and txntype = 'PAYMENT'"
        ' Only the first matching row is refunded, and LPAY may appear anywhere in the remark, not
        ' only as a prefix.
        lsSQL = lsSQL & " and remark like '%LPAY%'"
        dt = goFC.Execute(lsSQL, 0)
        If dt.EOF Then Void_LinePayment = True : Exit Function
        vlTknNo = dt("CardNo") & ""
        vlAmt = ValFS(dt("TxnAmt") & "")
        vlRNo = ValFS(dt("Rno") & "")

        WriteLog("Void_LinePayment start.")

        If vlAmt = 0 Then
            vlErrMessage = "LinePay退款金額為零"
            WriteLog(vlErrMessage)
            Void_LinePayment = True
            Exit Function
        End If


        vlCTK = New UDT_CTK
        vlCTK.TKAPID = "LPAY"
        vlCTK.TxnType = "REFUND" '退款
        vlCTK.CTK_Request = vlTknNo & "," & vlAmt
        vlCTK.TxnAmt = vlAmt
        vlCTK.TKNo = vlTknNo
        vlCTK.CheckNo = psCheckNo

        If ProcCTK(vlCTK, False) = False Then
            vlErrMessage = vlCTK.ErrorMsg

            frmMsg.ShowMsg(vlErrMessage, "", False)
            WriteLog(vlErrMessage)

            Void_LinePayment = False
            Exit Function
        End If

        '更新交易記錄
        vSQL = " Select RNo, RefCheckNo, TxnType, CardNo, "
        vSQL = vSQL & "    TxnAmt, TxnPoint,"
        vSQL = vSQL & "    POSID , UserID, Remark, FileDate, TxnDept, TxnDate "
        vSQL = vSQL & " From VCardLog "
        ' Reloads the grid for gOPDate whatever psOPDate was.
        vSQL = vSQL & "   Where TxnDate = " & QuotDate(gOPDate, "")
        vSQL = vSQL & "   Order By RNo "
        FGLoad(fgVCardLog, vSQL)
        WriteLog("Void_LinePayment done.")

        Void_LinePayment = True

ExitSub:
        On Error Resume Next
        Exit Function

ErrHandler:
        ErrorSave("fmAP220_Void_LinePayment", "")
        Resume ExitSub
        Resume Next
    End Function

    ''' <summary>
    ''' Stores the clicked row's check number in mvCheckNo, which cmdVoidLinePay_Click uses to
    ''' reselect the row after reloading, and shows it on lblMsg.
    ''' </summary>
    Private Sub fgVCardLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgVCardLog.Click
        On Error GoTo ErrHandler

        Dim vlRow
        vlRow = fgVCardLog.Row
        If vlRow > 0 Then
            mvCheckNo = fgVCardLog.Item(vlRow, fgVCardLog_CheckNo)
            vMsg = _T("結帳單號:", "") & mvCheckNo
            lblMsg.Text = vMsg
        End If

ExitSub:
        On Error Resume Next
        Exit Sub

ErrHandler:
        ErrorProc("fmAP220_fgVCardLog_Click")
        Resume ExitSub
        Resume Next

    End Sub

End Class
