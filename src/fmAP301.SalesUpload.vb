' Builds end-of-day output for the point-of-sale form: a 58mm receipt section listing the day's
' orders and order pickups, and a sales report of this month's and last month's totals.
' PrintProdOrder_58mm writes tables into moPrintForm.vsp, reading order headers from PO_H and
' matching lines from ORDERI. SendAR01 and SendAR01_Notify both append the two monthly totals to
' the form-level mvAR01SendBuf and then deliver the whole buffer. SendAR01 sends it through a
' two-step TCP exchange with a configured host, and SendAR01_Notify passes it to an external
' program. Neither method clears the buffer, so whatever it already held is sent too.
' cmdPrint_Click checks the entered date and chooses which daily report to print.
Imports ADODB
Imports C1.Win.C1FlexGrid
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO

Partial Public Class fmAP301
	Inherits System.Windows.Forms.Form


    Private Sub PrintProdOrder_58mm(ByVal pvOPDate As Object)
		'列出開單資料
        On Error GoTo ErrorHandler

        ' oRs walks the order headers, and oRs2 is reused for each per-order ORDERI lookup.
        Dim oRs As FitsRS
        Dim oRs2 As FitsRS

        Dim vTable$ = "", vHead$ = "", vPrintLine$ = "", vBuf$ = ""
        Dim vWidth$ = "", vWidthHead$ = "", vWidthBody$ = "", vParagraph$ = ""
        vWidth = "" : vWidthHead = "" : vWidthBody = "" : vParagraph = ""
        Dim vGR2$ = ""
        Dim vSubTitle$ = ""

        Dim i As Integer
        Dim vWidthDef As Object
        Dim vOrderNo$ = "", vStatus$ = "", vOrderAmt As Object, vPayedAmt As Object
        Dim vChkCd$ = ""

        With moPrintForm.vsp

            .FontSize = 7

            .FontBold = False

            ' First section: orders dated on the operating day, excluding pay type 'SO', sorted by
            ' order number so the receipt lists them in sequence.
            vSQL = "Select OrderNo, Status , amt, PayedAmt from PO_H "
            vSQL = vSQL & " Where OrderDate = " & FitsDB.goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   and paytype <> 'SO'  "
            vSQL = vSQL & " Order by orderno "

            oRs = FitsDB.goFC.Execute(vSQL, 0)

            ' The title and column header are added only when the query returned rows, so a day
            ' with no orders prints nothing for this section.
            If oRs.EOF = False Then
                ' title
                vWidth = "<1000#>550#>500#<650;"
                vHead = _T("訂單#金額#訂金#狀態;", "")
                .CurrentY += 100
                vParagraph = _T("本日訂單明細", "")
                .Paragraph = vParagraph
                .AddTable(vWidth, "", vHead)
            End If

            While oRs.EOF = False

                vOrderNo = oRs("OrderNo") & ""
                vStatus = oRs("Status") & ""
                vOrderAmt = ValFS((oRs("Amt") & ""))
                vPayedAmt = ValFS((oRs("PayedAmt") & ""))
                ' Reset for every order so that a check code found for the previous order is not
                ' printed again on this one.
                vChkCd = ""
                ' Only the two statuses below look for a check code, and every other status prints
                ' with an empty code. The lookup finds the same-day ORDERI row whose item name
                ' marks the deposit or the pickup and whose Remark is PO: followed by the order
                ' number.
                Select Case vStatus
                    Case _T("已付訂", "")
                        vSQL = "SELECT * "
                        vSQL &= "  FROM ORDERI "
                        vSQL &= "  Where OPDate = " & FitsDB.goFC.QuotDate(pvOPDate)
                        vSQL &= "   AND ItemName = " & QuotStr(_T("訂單訂金", ""), False)
                        vSQL &= "   AND Remark = " & QuotStr("PO:" & vOrderNo, False)
                        oRs2 = FitsDB.goFC.Execute(vSQL, 0)
                        If oRs2.EOF = False Then
                            vChkCd = oRs2("RefCheckNo") & ""
                            ' Only the first matching row is used. Mid from position 7 drops the
                            ' first six characters of RefCheckNo, so ABCDEF1234 becomes 1234, and
                            ' a value of six characters or fewer gives an empty code.
                            vChkCd = VB.Mid(vChkCd, 7)
                        End If
                    Case _T("已取貨", "")
                        vSQL = "SELECT * "
                        vSQL &= "  FROM ORDERI "
                        vSQL &= "  Where OPDate = " & FitsDB.goFC.QuotDate(pvOPDate)
                        vSQL &= "   AND ItemName = " & QuotStr(_T("訂單提貨", ""), False)
                        vSQL &= "   AND Remark = " & QuotStr("PO:" & vOrderNo, False)
                        oRs2 = FitsDB.goFC.Execute(vSQL, 0)
                        If oRs2.EOF = False Then
                            vChkCd = oRs2("RefCheckNo") & ""
                            vChkCd = VB.Mid(vChkCd, 7)
                        End If
                End Select

                vPrintLine = vOrderNo & "#"
                vPrintLine = vPrintLine & vOrderAmt & "#"
                vPrintLine = vPrintLine & vPayedAmt & "#"
                ' Status and check code share the last column with no separator between them.
                vPrintLine = vPrintLine & vStatus & vChkCd & ";"
                .AddTable(vWidth, vHead, vPrintLine, "", "", True)

                oRs.MoveNext()
            End While


            ' Second section: orders picked up on the operating day but placed on a different day.
            ' Orders both placed and picked up today therefore appear only in the first section.
            vSQL = "Select OrderNo, Status  , amt from PO_H "
            vSQL = vSQL & " Where ShipDate = " & FitsDB.goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   and OrderDate <> ShipDate"
            vSQL = vSQL & "   and paytype <> 'SO'  "
            vSQL = vSQL & " Order by orderno "

            oRs = FitsDB.goFC.Execute(vSQL, 0)

            If oRs.EOF = False Then
                ' title
                vWidth = "<1400#>600#<700;"
                vHead = _T("訂單#金額#狀態-單號;", "")
                .CurrentY += 100
                vParagraph = _T("本日訂單提貨", "")
                .Paragraph = vParagraph
                .AddTable(vWidth, "", vHead)
            End If
            While oRs.EOF = False

                vOrderNo = oRs("OrderNo") & ""
                vStatus = oRs("Status") & ""
                vOrderAmt = ValFS((oRs("Amt") & ""))
                vChkCd = ""
                ' Unlike the first section, the pickup lookup runs for every order whatever its
                ' status.
                vSQL = "SELECT * "
                vSQL &= "  FROM ORDERI "
                vSQL &= "  Where OPDate = " & FitsDB.goFC.QuotDate(pvOPDate)
                vSQL &= "   AND ItemName =  " & QuotStr(_T("訂單提貨", ""), False)
                vSQL &= "   AND Remark = " & QuotStr("PO:" & vOrderNo, False)
                oRs2 = FitsDB.goFC.Execute(vSQL, 0)
                If oRs2.EOF = False Then
                    vChkCd = oRs2("RefCheckNo") & ""
                    vChkCd = VB.Mid(vChkCd, 7)
                End If

                vPrintLine = vOrderNo & "#"
                vPrintLine = vPrintLine & vOrderAmt & "#"
                vPrintLine = vPrintLine & vStatus & vChkCd & ";"
                .AddTable(vWidth, vHead, vPrintLine, "", "", True)

                oRs.MoveNext()
            End While

        End With

TheExit:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ' Any runtime error is reported under this name and the sub exits, leaving any tables
        ' already added in the preview.
        ErrorProc("fmAP301_PrintProdOrder_58mm")
        Resume TheExit
	End Sub

	Public Function SendAR01(ByVal pvOPDate As String) As Boolean
		On Error GoTo ErrorHandler

        Dim oSocket As Net.Sockets.TcpClient
        Dim oStream As Net.Sockets.NetworkStream
        Dim vHostIP, vPort, vFitsLLID As String
        SendAR01 = False

        Dim vMsg As String, vReplyText As String = ""
        Dim vErrMsg As String

        vMsg = "POS:" & gPOSID & ", AR01Key=***"
        bmADODB.WriteAPLog(App.EXEName, _
                            _T("營業回報", ""), _
                            vMsg, Nothing)

        Dim vMonth As Integer
        Dim vYear As Integer

        Dim oRs As FitsRS
        Dim vSalesThisMonth As String
        Dim vSalesLastMonth As String
        Dim vDateB As String = ""
        Dim vDateE As String = ""

        ' This month's range starts on the first of pvOPDate's month and runs up to, but not
        ' including, the first of the next month. For a December date the year rolls over, so the
        ' end is January first of the following year.
        vMonth = DateAndTime.Month(pvOPDate)
        vYear = DateAndTime.Year(pvOPDate)
        vDateB = vYear & "/" & FormatFS(vMonth, "00") & "/01"
        If vMonth = 12 Then
            vYear = vYear + 1
            vMonth = 1
        Else
            vMonth = vMonth + 1
        End If
        vDateE = vYear & "/" & FormatFS(vMonth, "00") & "/01"

        vSQL = "select sum(OrderAmt) as sales "
        vSQL = vSQL & " From M_CHECK"
        vSQL = vSQL & " where opdate >= " & FitsDB.goFC.QuotDate(vDateB)
        vSQL = vSQL & "   and opdate < " & FitsDB.goFC.QuotDate(vDateE)

        oRs = FitsDB.goFC.Execute(vSQL, 0)
        If oRs.EOF = False Then
            vSalesThisMonth = ValFS((oRs("sales") & ""))
            vMsg = _T("本月累計: ", "") & FormatFS(vSalesThisMonth, "#,##0")
            ' The total goes onto a new line of the shared buffer and is formatted with thousands
            ' separators.
            mvAR01SendBuf = mvAR01SendBuf & vbCrLf & vMsg
        End If

        ' Last month's range ends at the first of pvOPDate's month and begins one month earlier. A
        ' January date rolls back to December of the previous year.
        vMonth = DateAndTime.Month(pvOPDate)
        vYear = DateAndTime.Year(pvOPDate)
        vDateE = vYear & "/" & FormatFS(vMonth, "00") & "/01"
        If vMonth = 1 Then
            vYear = vYear - 1
            vMonth = 12
        Else
            vMonth = vMonth - 1
        End If
        vDateB = vYear & "/" & FormatFS(vMonth, "00") & "/01"

        vSQL = "select sum(OrderAmt) as sales "
        vSQL = vSQL & " From M_CHECK"
        vSQL = vSQL & " where opdate >= " & FitsDB.goFC.QuotDate(vDateB)
        vSQL = vSQL & "   and opdate < " & FitsDB.goFC.QuotDate(vDateE)

        oRs = FitsDB.goFC.Execute(vSQL, 0)
        If oRs.EOF = False Then
            vSalesLastMonth = ValFS((oRs("sales") & ""))
            vMsg = _T("上月累計: ", "") & FormatFS(vSalesLastMonth, "#,##0")
            ' Appended on the same line as this month's total, separated by two spaces. If the
            ' query returns no row, nothing is appended.
            mvAR01SendBuf = mvAR01SendBuf & "  " & vMsg
        End If

        vHostIP = ""
        vPort = ""
        ' Host and port come from system parameters, and a missing or empty value falls back to
        ' the built-in default.
        If FitsDB.goFC.GetParamValue("AR01HostIP", vHostIP) = False Then
            vHostIP = ""
        End If
        If vHostIP = "" Then
            vHostIP = "203.0.113.10"
        End If
        '基本系統參數檔 AR01HostIP AR01Port
        If FitsDB.goFC.GetParamValue("AR01Port", vPort) = False Then
            vPort = ""
        End If
        If vPort = "" Then
            vPort = "3600"
        End If

        oSocket = New Net.Sockets.TcpClient
        vErrMsg = ""
        ' A failed connection is shown to the user and the function returns False without sending
        ' anything.
        If SockConnect(oSocket, vHostIP, vPort, vErrMsg, 5) = False Then
            vMsg = _T("連線錯誤", "") & ":" & vErrMsg
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo theExit
        End If

        oStream = oSocket.GetStream

        ' The two-character code sent in both messages is GB only when LLID is GB, and 00
        ' otherwise.
        If LLID = "GB" Then
            vFitsLLID = "GB"
        Else
            vFitsLLID = "00"
        End If

        ' The first message carries the operating date formatted by FormatFS as year, month and
        ' day, followed by mvAR01Key. The reply must hold status 00 at characters 13 and 14 before
        ' the report itself is sent.
        vMsg = "AR01SEND_KEY" & vFitsLLID & FormatFS(pvOPDate, "YYYYMMDD") & mvAR01Key

        If SockSendRecv(oStream, vMsg, vReplyText, "N", 30) = False Then
            vMsg = _T("資料傳輸錯誤", "") & ":" & "SendAR01"
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo theExit
        End If
        ' Status 99 gets its own logged message and ends the send. Any other status that is not 00
        ' is logged and shown together with the whole reply.
        If Mid(vReplyText, 13, 2) = "99" Then
            vMsg = _T("本店己超過保固期了,無法再傳送業績報告", "")
            bmADODB.WriteAPLog(App.EXEName, _
                                _T("營業回報", ""), _
                                vMsg, Nothing)
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo theExit
        End If

        If Mid(vReplyText, 13, 2) <> "00" Then
            vMsg = _T("回應錯誤", "") & ":" & vReplyText
            bmADODB.WriteAPLog(App.EXEName, _
                                _T("營業回報", ""), _
                                vMsg, Nothing)
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo theExit
        End If
        ' Cleared before the variable is reused for the second reply.
        vReplyText = ""

        vMsg = _T("店代號:", "") & gStoreID
        bmADODB.WriteAPLog(App.EXEName, _
                            _T("營業回報", ""), _
                            vMsg, Nothing)

        ' AR01SEND START
        vMsg = "AR01SENDMAIL" & vFitsLLID _
                & gStoreID & "|" & mvAR01SendBuf
        ' The report message is the fixed prefix, the code, gStoreID, a pipe and then the entire
        ' accumulated mvAR01SendBuf.
        If SockSendRecv(oStream, vMsg, vReplyText, "N", 30) = False Then
            vMsg = _T("資料傳輸錯誤", "") & ":" & "SendAR01"
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo theExit
        End If
        ' A second reply other than 00 is only logged with the host and port and does not change
        ' the result.
        If Mid(vReplyText, 13, 2) = "00" Then
            'AR01SEND END
            vMsg = _T("營業回報OK", "")
            bmADODB.WriteAPLog(App.EXEName, _
                                _T("營業回報", ""), _
                                vMsg, Nothing)
            WriteLog(vMsg)
        Else
            vMsg = _T("主機回應:", "") & vReplyText & "/" & vHostIP & ":" & vPort
            bmADODB.WriteAPLog(App.EXEName, _
                                _T("營業回報", ""), _
                                vMsg, Nothing)
            WriteLog(vMsg)
        End If

        ' Reached only after both exchanges were transmitted, so True does not mean the host
        ' accepted the report.
        SendAR01 = True

theExit:

        ' Resume Next lets both Close calls run even when an early exit left oStream unset.
        On Error Resume Next

        oStream.Close()
        oSocket.Close()

        Exit Function

ErrorHandler:
        ErrorProc("fmAP301_SendAR01")
        Resume theExit
    End Function

	Public Function SendAR01_Notify(ByVal pvOPDate As String) As Boolean
		On Error GoTo ErrorHandler

        Dim vMsg As String

        SendAR01_Notify = False

        vMsg = "POS:" & gPOSID & ", SendAR01_Notify"
        WriteLog(vMsg)
        bmADODB.WriteAPLog(App.EXEName, _
                            _T("營業回報", ""), _
                            vMsg, Nothing)

        Dim vMonth As Integer
        Dim vYear As Integer
        Dim oRs As FitsRS
        Dim vSalesThisMonth As String
        Dim vSalesLastMonth As String
        Dim vDateB As String = ""
        Dim vDateE As String = ""

        ' Same two monthly ranges and totals as SendAR01, appended to mvAR01SendBuf the same way.
        ' Calling both methods therefore appends the totals twice.
        vMonth = DateAndTime.Month(pvOPDate)
        vYear = DateAndTime.Year(pvOPDate)
        vDateB = vYear & "/" & FormatFS(vMonth, "00") & "/01"
        If vMonth = 12 Then
            vYear = vYear + 1
            vMonth = 1
        Else
            vMonth = vMonth + 1
        End If
        vDateE = vYear & "/" & FormatFS(vMonth, "00") & "/01"

        vSQL = "select sum(OrderAmt) as sales "
        vSQL = vSQL & " From M_CHECK"
        vSQL = vSQL & " where opdate >= " & FitsDB.goFC.QuotDate(vDateB)
        vSQL = vSQL & "   and opdate < " & FitsDB.goFC.QuotDate(vDateE)

        oRs = FitsDB.goFC.Execute(vSQL, 0)
        If oRs.EOF = False Then
            vSalesThisMonth = ValFS((oRs("sales") & ""))
            vMsg = _T("本月累計: ", "") & FormatFS(vSalesThisMonth, "#,##0")
            mvAR01SendBuf = mvAR01SendBuf & vbCrLf & vMsg
        End If

        vMonth = DateAndTime.Month(pvOPDate)
        vYear = DateAndTime.Year(pvOPDate)
        vDateE = vYear & "/" & FormatFS(vMonth, "00") & "/01"
        If vMonth = 1 Then
            vYear = vYear - 1
            vMonth = 12
        Else
            vMonth = vMonth - 1
        End If
        vDateB = vYear & "/" & FormatFS(vMonth, "00") & "/01"

        vSQL = "select sum(OrderAmt) as sales "
        vSQL = vSQL & " From M_CHECK"
        vSQL = vSQL & " where opdate >= " & FitsDB.goFC.QuotDate(vDateB)
        vSQL = vSQL & "   and opdate < " & FitsDB.goFC.QuotDate(vDateE)

        oRs = FitsDB.goFC.Execute(vSQL, 0)
        If oRs.EOF = False Then
            vSalesLastMonth = ValFS((oRs("sales") & ""))
            vMsg = _T("上月累計: ", "") & FormatFS(vSalesLastMonth, "#,##0")
            mvAR01SendBuf = mvAR01SendBuf & "  " & vMsg
        End If

        ' The accumulated buffer is passed to the external program as its argument. DoEvents and a
        ' 0.1 pause follow before completion is logged.
        StartProg("C:\GoBK\notify.exe", _
                    mvAR01SendBuf, _
                    0)
        DoEvents()
        Pause(0.1)
        vMsg = "POS:" & gPOSID & ", SendAR01_Notify完成"
        WriteLog(vMsg)
        bmADODB.WriteAPLog(App.EXEName, _
                            "營業回報", _
                            vMsg, Nothing)

        ' True is returned once StartProg returns without raising an error.
        SendAR01_Notify = True

theExit:
        On Error Resume Next
        Exit Function

ErrorHandler:
        ErrorProc("fmAP301_SendAR01_Notify")
        Resume theExit


    End Function

	Private Sub chkPayTypeRpt_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

	End Sub

    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click
        On Error GoTo ErrorHandler

        Dim vMsg As String = ""
        Dim vSubTitle As String = ""
        Dim vOPDate As Object

        ' txtDateB is the only input. Text that IsDate rejects produces a message, and nothing is
        ' printed.
        vOPDate = txtDateB.Text

        If IsDate(vOPDate) = False Then
            '請輸入正確日期
            vMsg = _T("請輸入正確日期", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo theExit
        End If

        ' The "LANRAREL" setting uses its own daily report. Every other value prints the standard
        ' revenue report.
        Select Case gvCustApp

            Case "LANRAREL"
                ' The date is passed on as the typed text, converted with CStr.
                PrintDailyRptByLANRAREL(CStr(vOPDate))

            Case Else
                '印營收報表
                PrintDailyRpt(CStr(vOPDate), "", False)

        End Select

theExit:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ' Errors from either report routine are caught here and reported under this name before
        ' the sub exits.
        ErrorProc("cmdPrint_Click")
        Resume theExit
    End Sub

End Class
