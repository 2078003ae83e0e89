' Connects the point-of-sale to a member service. It covers department, employee and company
' pickers, member card lookup, health-coin redemption and reversal, coupon redemption and
' reversal, check-detail upload, and undoing all of these when a check is voided. Requests go out
' through ProcCTK or ProcSVC on a request record whose payload is a comma-joined string built
' here. Replies come back in RMSG, split on commas, and element 3 usually becomes the TxnDept of a
' VCardLog row. DRADAVEX_WriteVcardLog writes those rows: a reversal is normally an ADD of a new
' row followed by an UPDATE that relabels the original row, found by its TxnDept. All routines but
' the ID helper trap errors with On Error GoTo, report through ErrorProc and resume at a label
' that returns the result variable as it stands.
Imports C1.Win.C1FlexGrid
Imports System.IO

Module bmDRADAVEX

    ''' <summary>
    ''' Lets the cashier pick a department, then an employee of that department, from two pick
    ''' lists, and returns them joined with a slash: department A01 and employee 1234 give A01/1234.
    ''' </summary>
    Public Function DRADAVEX_getOCheckServID(ByVal psPayType As String) As String
        On Error GoTo ErrHandle
        Dim loConn As FitsConnection
        Dim lsConn As String
        Dim lsDepartmentcode, lsEmpNo As String
        Dim lsDepartmentName, lsEmpName As String
        Dim loRs As FitsRS
        Dim lsOCheckServID As String = ""

        lsConn = "Provider=SQLOLEDB.1;Password=<password>;Persist Security Info=True;User ID=POS;Initial Catalog=Switch;Data Source=192.168.1.72"
        loConn = New FitsConnection(lsConn)

        vSQL = "select DEPARTMENT_CODE, DEPARTMENT_CNAME"
        vSQL &= " from eHRMS_Dept_POS"

        loRs = loConn.Execute(vSQL)
        ' PickRST fills the code and name from the chosen row. When the cashier backs out it
        ' returns False and the function exits before any result string is built.
        If Not frmCombo.PickRST(loRs, lsDepartmentcode, lsDepartmentName, _T("代碼"), _T("部門名稱")) Then Exit Function

        vSQL = "select EMPLOYEE_NO, EMPLOYEE_CNAME"
        vSQL &= " from eHRMS_EMP_POS"
        ' The employee query is filtered by the department code just picked, so the second list
        ' always depends on the first choice.
        vSQL &= " where DEPARTMENT_CODE = " & QuotStr(lsDepartmentcode)
        loRs = loConn.Execute(vSQL)
        If Not frmCombo.PickRST(loRs, lsEmpNo, lsEmpName, _T("代碼"), _T("員工名稱")) Then Exit Function

        ' The result is assigned only after both picks succeed, so an error raised earlier resumes
        ' at ErrExit with the result still empty.
        lsOCheckServID = lsDepartmentcode & "/" & lsEmpNo

ErrExit:
        On Error Resume Next
        Return lsOCheckServID
ErrHandle:
        Call ErrorProc("DRADAVEX_getOCheckServID")
        ' Resume ErrExit clears the error state so the function can return normally instead of
        ' rethrowing.
        Resume ErrExit
        Return lsOCheckServID
    End Function

    ''' <summary>
    ''' Shows the affiliated-company list and returns the VAT number column of the chosen row as the
    ''' company ID. The name column only labels the list. Cancelling exits before the result is
    ''' assigned.
    ''' </summary>
    Public Function DRADAVEX_getCompanyID(ByVal psPayType As String) As String
        On Error GoTo ErrHandle
        Dim loConn As FitsConnection
        Dim lsConn As String
        Dim lsCompanyID As String
        Dim lsCompanyName As String
        Dim loRs As FitsRS
        Dim lsCompanyInfo As String = ""

        lsConn = "Provider=SQLOLEDB.1;Password=<password>;Persist Security Info=True;User ID=POS;Initial Catalog=Switch;Data Source=192.168.1.72"
        loConn = New FitsConnection(lsConn)

        vSQL = "select VAT_Number, CMY_Name"
        vSQL &= " from Affiliated_CMY"

        loRs = loConn.Execute(vSQL)

        If Not frmCombo.PickRST(loRs, lsCompanyID, lsCompanyName, _T("代碼"), _T("公司名稱")) Then Exit Function

        lsCompanyInfo = lsCompanyID

ErrExit:
        On Error Resume Next
        Return lsCompanyInfo
ErrHandle:
        Call ErrorProc("DRADAVEX_getCompanyID")
        Resume ErrExit
        Return lsCompanyInfo
    End Function


    ''' <summary>
    ''' Looks up a member by mobile number and copies the card number of the first returned row into
    ''' psCardNbr. It returns True only when a row exists. With no match it exits with False and
    ''' leaves psCardNbr as the caller passed it.
    ''' </summary>
    Public Function DRADAVEX_QryCardNbr(ByVal psMobile As String, ByRef psCardNbr As String) As Boolean
        On Error GoTo ErrHandle
        Dim loConn As FitsConnection
        Dim lsConn As String
        Dim loRs As FitsRS
        Dim lbOK As Boolean = False

        ' This lookup opens its own connection to a different data source from the two pickers
        ' above, though the catalog name is the same.
        lsConn = "Provider=SQLOLEDB.1;Password=<password>;Persist Security Info=True;User ID=POS;Initial Catalog=Switch;Data Source=192.168.1.48"
        loConn = New FitsConnection(lsConn)

        vSQL = "select card_nbr, local_name, mobile, member_id "
        vSQL &= " from Member_Data"
        vSQL &= " where mobile = " & QuotStr(psMobile)

        loRs = loConn.Execute(vSQL)
        If Not loRs.EOF Then
            ' Appending an empty string turns the field value into a string before it is handed
            ' back.
            psCardNbr = loRs.Item("card_nbr") & ""
        Else
            Exit Function
        End If

        lbOK = True

ErrExit:
        On Error Resume Next
        Return lbOK
ErrHandle:
        Call ErrorProc("DRADAVEX_QryCardNbr")
        Resume ErrExit
        Return lbOK
    End Function

    ''' <summary>
    ''' Writes two one-element JSON array files under C:\CTK describing a cancellation for the S123
    ''' service. One holds a fixed tool id and the amount to reverse. The other holds a single
    ''' product line that stands for the whole refund.
    ''' </summary>
    Public Sub WriteS123CancelFile(psCheckNo As String, psCheckAmt As Integer)
        On Error GoTo ErrHandle
        Dim lsCTKDir As String = "C:\CTK"
        Dim rStr As String
        Dim tkno As String
        Dim lsProductJson As String
        Dim lsCancelLog As String = "S123Pay.txt"
        Dim lsCancelProductLog As String = "S123Product.txt"
        Dim rs As FitsRS
        Dim lsJson, payname, UserId As String
        Dim payamt As Decimal
        Dim pointdiscount, pointamt As Integer

        ' When the folder is missing, nothing is deleted or written.
        If Not IO.Directory.Exists(lsCTKDir) Then Exit Sub

        lsCancelLog = AddBackslash(lsCTKDir, "\") & lsCancelLog
        lsCancelProductLog = AddBackslash(lsCTKDir, "\") & lsCancelProductLog

        '先清空檔案
        If FileExists(lsCancelLog) Then
            File.Delete(lsCancelLog)
        End If

        If FileExists(lsCancelProductLog) Then
            File.Delete(lsCancelProductLog)
        End If

        ' Both files were already deleted above, so an empty check number leaves the folder with
        ' neither file.
        If psCheckNo = "" Then Exit Sub

        ' The recordset from this first call is replaced by the order query below before it is
        ' read.
        rs = goFC.Execute("")
        lsJson = ""
        payname = ""
        UserId = ""
        payamt = 0
        pointdiscount = 0
        pointamt = psCheckAmt

        ' Only order rows of the open business day (opdate null) that belong to this check are
        ' read, in rno order.
        goFC.SQL = "select * from orderi where opdate is null  and refcheckno = " & QuotStr(psCheckNo) & " order by rno "
        rs = goFC.Execute
        Do Until rs.EOF
            payname = rs.Item("ItemName")
            ' Only rows of the health-coin deduction item add to pointdiscount; every other row is
            ' read and ignored.
            If payname = "健康幣抵扣" Then
                pointdiscount += Val(rs.Item("Amt"))
            End If
            rs.MoveNext()
        Loop

        UserId = "01000000"
        ' The amount to reverse is the check amount plus the summed deduction amounts. For
        ' example, a check amount of 800 with deduction rows whose Amt values sum to 200 gives
        ' 1000.
        payamt = pointamt + pointdiscount

        'S123point ====================
        If lsJson <> "" Then lsJson &= ","
        lsJson &= "{" & QuotDStr("tool_id") & ":" & QuotDStr(UserId)
        ' payment_amount goes through QuotDStr like the tool id, while the numeric product fields
        ' below are written without it.
        lsJson &= "," & QuotDStr("payment_amount") & ":" & QuotDStr(payamt) & "}"
        If lsJson <> "" Then
            WriteText("[" & lsJson & "]", lsCancelLog)
        End If
        'S123point--END ====================
        lsJson = ""
        payname = "消費金額"
        Dim ncnt As Decimal = 1
        ' The product line uses quantity 1 and the check amount itself, not payamt, as both total
        ' and unit price. In the example above it carries 800 while the payment file carries 1000.
        Dim amtofgoods As Decimal = pointamt
        Dim unitprice As Decimal = pointamt
        Dim productid As String = "001"

        '把產品json轉為陣列 //單次銷售作廢時時，會將扣抵視為一筆退貨商品項，產品僅出現退貨商品首項，以此商品作為扣抵的單位退貨。
        If lsJson <> "" Then lsJson &= ","
        lsJson &= "{" & QuotDStr("Product_no") & ":" & QuotDStr(productid)
        lsJson &= "," & QuotDStr("Amount_of_goods") & ":" & ncnt
        lsJson &= "," & QuotDStr("sum") & ":" & amtofgoods
        lsJson &= "," & QuotDStr("Unit_price") & ":" & unitprice
        lsJson &= "," & QuotDStr("Taxable") & ":" & QuotDStr("1")
        lsJson &= "}"
        If lsJson <> "" Then
            WriteText("[" & lsJson & "]", lsCancelProductLog)
        End If
        'S123point--END ====================


ErrExit:
        On Error Resume Next
        Exit Sub
ErrHandle:
        Call ErrorProc(gPOSID & "_WriteS123CancelFile")
        Resume ErrExit
    End Sub

    ''' <summary>
    ''' Sends a void for a check to the S123 service, then queries the member and shows the
    ''' health-coin balance and open-day sales. It does nothing unless both the check number and the
    ''' card number are non-empty.
    ''' </summary>
    Public Sub CancelDataToS123(psCheckNo As String, psCheckAmt As String, psPointDiscount As String, psCardNo As String, psRedeemPoint As String, psOPDate As String, psPOSID As String)
        On Error GoTo ErrHandle
        Dim lsMsg As String
        Dim uCtk As UDT_CTK
        Dim lsSign As String = "N"
        Dim lsRMSG() As String

        If psCheckNo = "" Then Exit Sub
        If psCardNo = "" Then Exit Sub

        'voidtxn
        uCtk.TKAPID = "S123"
        uCtk.TxnType = "voidtxn "
        ' Void payload order: card number, check amount, check number, business date, POS id
        ' twice, and the sign flag N.
        uCtk.TKNo = psCardNo & "," & psCheckAmt & "," & psCheckNo & "," & psOPDate & "," & psPOSID & "," & psPOSID & "," & lsSign
        uCtk.CALL_TIME_OUT = 30
        If Not ProcCTK(uCtk) Then
            ' A failed void stops the routine with a message only when CTK_RCode is not four
            ' spaces. With a four-space code the failure is passed over and the member query still
            ' runs.
            If uCtk.CTK_RCode <> "    " Then
                lsMsg = uCtk.ErrorMsg & vbCrLf
                lsMsg &= "帳單作廢後,發動健康幣返還與沖正失敗" & vbCrLf
                lsMsg &= "請與資訊單位聯繫"
                frmMsg.ShowMsg(lsMsg)
                Exit Sub
            End If
        End If

        uCtk.TKAPID = "S123"
        uCtk.TxnType = "vipquery"
        ' The member query sends the card number followed by the type C.
        uCtk.TKNo = psCardNo & ",C"
        uCtk.CALL_TIME_OUT = 30
        If Not ProcCTK(uCtk) Then
            frmMsg.ShowMsg(uCtk.ErrorMsg)
            Exit Sub
        End If

        ' The reply is split on commas. Element 1 is the member number, also used for the sales
        ' total; element 2 is the mobile number; element 3 is shown under the member label;
        ' element 4 is the health-coin balance. A reply with fewer than five elements raises an
        ' index error and ends in ErrHandle.
        lsRMSG = Split(uCtk.RMSG, ",")
        lsMsg = "會員 : " & lsRMSG(3) & vbCrLf
        lsMsg &= "會員編號 : " & lsRMSG(1) & vbCrLf
        lsMsg &= "手機號碼 : " & lsRMSG(2) & vbCrLf & vbCrLf
        lsMsg &= "退貨作業完成 " & vbCrLf & vbCrLf
        lsMsg &= "健康幣餘額 : " & lsRMSG(4) & vbCrLf
        lsMsg &= "當日消費付款金額 : " & getVIPDaySales(lsRMSG(1)) & vbCrLf

        frmMsg.ShowMsg(lsMsg)

ErrExit:
        On Error Resume Next
        Exit Sub
ErrHandle:
        Call ErrorProc(gPOSID & "_CancelDataToS123")
        Resume ErrExit
    End Sub

    ''' <summary>
    ''' Sums CheckAmt over all open-day checks (opdate null) for one VIP number and returns it as a
    ''' Decimal through ValFS. An empty VIP number exits at once with the Decimal default 0.
    ''' </summary>
    Public Function getVIPDaySales(psVipNo As String) As Decimal
        On Error GoTo ErrHandle
        Dim lnDaySales As Decimal = 0
        Dim loRs As FitsRS
        Dim lsSQL As String

        If psVipNo = "" Then Exit Function

        lsSQL = "Select Sum(CheckAmt) as checkamt "
        lsSQL &= " From OCHECK "
        lsSQL &= " Where opdate is null "
        lsSQL &= "   and VIPNo = " & QuotStr(psVipNo)

        loRs = goFC.Execute(lsSQL)

        If Not loRs.EOF Then
            lnDaySales = ValFS(loRs("checkamt") & "")
        Else
            Exit Function
        End If

        Return lnDaySales

ErrExit:
        On Error Resume Next
        Return lnDaySales
ErrHandle:
        Call ErrorProc("getVIPDaySales")
        Resume ErrExit
        Return lnDaySales
    End Function

    ''' <summary>
    ''' Inspects a check before it is voided and warns the cashier about what it contains. A
    ''' stored-value top-up or payment leads to a confirmed reversal through VoidVCardByCheck.
    ''' Certain gift vouchers and health-coin deductions only produce messages. It returns True once
    ''' the messages are shown, even when the stored-value reversal fails. It returns False when the
    ''' cashier declines the confirmation or an error occurs.
    ''' </summary>
    Public Function DRADAVEXVoidCheckItem(psCheckNo As String) As Boolean
        On Error GoTo ErrHandle
        Dim lbVcardPoint As Boolean = False  '有儲值卡加值
        Dim lbVcardAdd As Boolean = False  '有儲值卡付款
        Dim lbRedeemPoint As Boolean = False  '有健康幣
        Dim lbTicketUsed As Boolean = False
        Dim lbTicketSell As Boolean = False
        Dim lbMGTicket As Boolean = False
        Dim lsMsg As String
        Dim lsOpt As String
        Dim loRs As FitsRS
        Dim lsItemName As String
        Dim lsServType As String
        Dim lsChecknoValue As String
        Dim lbDoVoid As Boolean = False

        lsChecknoValue = psCheckNo

        vSQL = "Select ItemName, ServType FROM ORDERI "
        vSQL &= "WHERE RefCheckNo = " & QuotStr(lsChecknoValue)
        loRs = goFC.Execute(vSQL)
        ' One pass over all order rows of the check, with no opdate filter, sets the flags;
        ' nothing is reversed inside the loop.
        Do Until loRs.EOF
            lsItemName = loRs.Item("ItemName")
            '紀錄有儲值卡加值, 健康幣抵扣
            Select Case lsItemName
                Case "儲值卡加值"
                    lbVcardPoint = True
                Case "健康幣抵扣"
                    lbRedeemPoint = True
            End Select

            lsServType = loRs.Item("ServType")
            '紀錄有墨攻禮券
            Select Case lsServType
                ' ServType T00Y or T00N marks a gift voucher that must be cancelled by hand, as
                ' the later message tells the cashier.
                Case "T00Y", "T00N"
                    lbMGTicket = True
            End Select
            loRs.MoveNext()
        Loop

        vSQL = "Select * FROM OCHECK "
        vSQL &= "WHERE CheckNo = " & QuotStr(lsChecknoValue)
        loRs = goFC.Execute(vSQL)

        ' Any PayAmt2 value other than the string 0 on the check row sets lbVcardAdd.
        If loRs.Item("PayAmt2") <> "0" Then
            lbVcardAdd = True
        End If

        If lbVcardPoint Or lbVcardAdd Then
            ' When both flags are set, the top-up message wins; either way the same reversal call
            ' follows.
            If lbVcardPoint Then
                lsMsg = "有儲值卡加值, 請確定是否要發動儲值卡沖正(加值取消)作業, 請準備好手機 QRCode"
            Else
                lsMsg = "有儲值卡付款作業, 請確定是否要發動儲值卡退貨作業, 請準備好手機 QRCode" & vbCrLf & vbCrLf
                lsMsg &= "本次消費的健康幣積點取消作業請至後臺調整"
            End If
            ' Declining the confirmation exits with the Boolean default False before any reversal
            ' is sent.
            If Not frmSure.ShowMsg(lsMsg) Then Exit Function

            ' A failed stored-value reversal is only reported; the function carries on and still
            ' returns True.
            If Not VoidVCardByCheck(psCheckNo) Then
                lsMsg = "沖正失敗"
                frmMsg.ShowMsg(lsMsg)
            End If
        End If

        If lbMGTicket Then
            lsMsg = "有墨攻禮券, 完成作廢請手動取消墨攻禮券"
            frmMsg.ShowMsg(lsMsg)
        End If

        If lbTicketSell Then
            lsMsg = "有TK禮券, 完成作廢後, 請至BHQ票券後台執行取銷作業"
            frmMsg.ShowMsg(lsMsg)
        End If

        If lbRedeemPoint Then
            lsMsg = "本交易有健康幣抵扣 , " & vbCrLf
            lsMsg &= "系統將自動沖正加回抵扣的健康幣 , " & vbCrLf
            lsMsg &= "因為本筆交易所產生的健康幣贈送也會取消, " & vbCrLf
            lsMsg &= "如果有錯誤訊息出現, 可能是贈送的健康幣已經被使用無法沖正" & vbCrLf
            lsMsg &= "請與後臺確認沖正餘額不足問題"
            frmMsg.ShowMsg(lsMsg)
        End If

        Return True

ErrExit:
        On Error Resume Next
        Return False
ErrHandle:
        Call ErrorProc("DRADAVEXVoidCheckItem")
        Resume ErrExit
        Return False
    End Function

    ''' <summary>
    ''' Reverses the stored-value transaction logged for a check. It takes the first VCardLog row of
    ''' type 81 or 86 for the check, sends a reversal through ProcSVC using that row's Remark as the
    ''' lookup number, and logs the card and the resulting balance. It returns True only when
    ''' ProcSVC succeeds.
    ''' </summary>
    Private Function VoidVCardByCheck(psCheckNo As String) As Boolean
        On Error GoTo ErrHandle
        Dim loRs As FitsRS
        Dim lsMsg, lsTxnType, lsSVCDir As String
        Dim uSVCin As UDT_SVC_InData
        Dim uSVCout As UDT_SVC_OutData
        Dim lsSVCtype
        Dim lbDone As Boolean = False

        ' SVC_DIR and SVCTYPE are read and upper-cased when configured. A configured folder that
        ' does not exist is reported, but the reversal still goes ahead.
        If Not GetParamValue("SVC_DIR", lsSVCDir) Then
            lsSVCDir = ""
        Else
            lsSVCDir = UCase(lsSVCDir)
            If Not DirExists(lsSVCDir) Then
                lsMsg = "SVC_DIR參數設定錯誤, 目錄不存在:" & lsSVCDir
                frmMsg.ShowMsg(lsMsg)
            End If
        End If

        If Not GetParamValue("SVCTYPE", lsSVCtype) Then
            lsSVCtype = ""
        Else
            lsSVCtype = UCase(lsSVCtype)
        End If

        vSQL = " Select * "
        vSQL &= " From VCardLog "
        vSQL &= " Where refCheckNo = " & QuotStr(psCheckNo)
        ' AND binds tighter than OR, so this selects rows for this check that are either type 81
        ' or type 86, and in both cases only rows whose Remark has no void marker.
        ' DRADAVEX_WriteVcardLog's UPDATE branch puts that marker into Remark, so rows already
        ' reversed are not picked again.
        vSQL &= " and TxnType = '81' and Remark NOT LIKE '%作廢%' "
        vSQL &= " or refCheckNo = " & QuotStr(psCheckNo)
        vSQL &= " and TxnType = '86' and Remark NOT LIKE '%作廢%'"
        loRs = goFC.Execute(vSQL)

        ' No matching row means there is nothing left to reverse, and the function returns False.
        If loRs.EOF Then
            Exit Function
        End If

        ' Only the first returned row is reversed, even if several rows match.
        lsTxnType = loRs.Item("TxnType") & ""
        uSVCin.ROC = loRs.Item("Remark") & ""
        uSVCin.CardType = "82"
        uSVCin.CouponID = gvSVC_CouponID
        uSVCin.CheckNo = psCheckNo
        uSVCout.CheckNo = uSVCin.CheckNo  'for 沖正交易找原號碼

        ' A logged type 86 is sent as reversal type 85 and anything else as 82; a row logged as
        ' 81, for example, is sent as 82.
        Select Case lsTxnType
            Case "86"
                uSVCin.TransType = "85"
            Case "92", "93"
                uSVCin.TransType = "85"
            Case Else
                uSVCin.TransType = "82"
        End Select

        ' Without a lookup number in Remark the reversal cannot be addressed, so it stops with a
        ' message and False.
        If uSVCin.ROC = "" Then
            lsMsg = "無調閱編號"
            frmMsg.ShowMsg(lsMsg)
            Exit Function
        End If

        If Not ProcSVC(uSVCin, uSVCout) Then
            lsMsg = "沖正作業失敗!!"
            frmMsg.ShowMsg(lsMsg)
            Exit Function
        End If

        ' Card number and remaining point balance come from the ProcSVC output record.
        lsMsg = "卡號: " & uSVCout.CardNo & "=> 沖正, 點數餘額: " & uSVCout.BalPoint
        WriteLog(lsMsg)
        lbDone = True

ErrExit:
        On Error Resume Next
        Return lbDone
ErrHandle:
        Call ErrorProc("VoidVCardByCheck")
        Resume ErrExit
        Return lbDone
    End Function

    ''' <summary>
    ''' Inserts or relabels VCardLog rows. With ADD it fills a new VCardLog from the arguments and
    ''' inserts it through AddNew. With UPDATE it runs the statement chosen by psTxnType, which
    ''' renames matching earlier rows to a reversed type. That statement also sets Remark to the
    ''' void prefix followed by the card number.
    ''' </summary>
    Public Function DRADAVEX_WriteVcardLog(ByVal psTxnType As String, _
                                        ByVal psCardNo As String, _
                                        ByVal psCouponNo As String, _
                                        ByRef psTicketQTY As String, _
                                        ByVal psTxnID As String, _
                                        ByVal psTxnDept As String, _
                                        ByVal psProType As String, _
                                        ByVal psRMTID As String, _
                                        ByVal psTxnAmt As String, _
                                        ByVal psCheckno As String
                                        ) As Boolean
        On Error GoTo ErrHandle
        Dim lbOK As Boolean = False
        Dim lsMsg, lsUpdate As String
        Dim uVCardLog As VCardLog

        uVCardLog = New VCardLog

        ' psCardNo is stored in Remark, psCouponNo in CardNo and psTxnID in RefCheckNo. The
        ' readers in this module query with that layout; HIQbm_VoidUploadDetail, for instance,
        ' finds an uploaded check through CardNo.
        uVCardLog.TxnType = psTxnType
        uVCardLog.Remark = psCardNo
        uVCardLog.CardNo = psCouponNo
        uVCardLog.POSID = gPOSID
        ' Quantity and amount both go through ValFS; the quantity is then converted to a 64-bit
        ' integer for TxnPoint, so "3" becomes 3.
        uVCardLog.TxnPoint = Convert.ToInt64(ValFS(psTicketQTY & ""))
        uVCardLog.RefCheckNo = psTxnID
        uVCardLog.TxnDate = gOPDate
        uVCardLog.TxnDept = psTxnDept
        uVCardLog.UserID = gUserID
        uVCardLog.TxnAmt = ValFS(psTxnAmt & "")

        Select Case psProType
            Case "ADD"
                ' A failed insert logs the ids and returns False. A successful one jumps to
                ' ErrExit, where the result becomes True.
                If Not uVCardLog.AddNew(goFC) Then
                    lsMsg = _T("扣抵票券作業, ") & psTxnID & ": mmrm_tid:" & psTxnDept & _T(" :寫入 VcardLog失敗")
                    WriteLog(lsMsg)
                    Exit Function
                Else : GoTo ErrExit
                End If
            Case "UPDATE"
                ' The redemption reversal matches rows on CardNo and TxnDept. The health-coin and
                ' upload cases match on TxnDept and the original type. The ticket-sale case
                ' matches on TxnDept, type and CardNo. A psTxnType with no case here changes
                ' nothing but still returns True.
                Select Case psTxnType
                    Case "核銷沖正"
                        vSQL = "UPDATE VCARDLOG set TxnType = '票券核銷被沖正', Remark = " & QuotStr("作廢 :" & psCardNo)
                        vSQL &= " WHERE CardNo =" & QuotStr(psCouponNo)
                        vSQL &= " AND TxnDept = " & QuotStr(psRMTID)
                        goFC.Execute(vSQL)

                    Case "健康幣沖正"
                        vSQL = "UPDATE VCARDLOG set TxnType = '健康幣抵扣被沖正', Remark = " & QuotStr("作廢 :" & psCardNo)
                        vSQL &= " WHERE TxnDept =" & QuotStr(psRMTID)
                        vSQL &= " AND TxnType = '健康幣抵扣'"
                        goFC.Execute(vSQL)

                    Case "票券銷售沖正"
                        vSQL = "UPDATE VCARDLOG set TxnType = '票券購買被沖正', Remark = " & QuotStr("作廢 :" & psCardNo)
                        vSQL &= " WHERE TxnDept =" & QuotStr(psRMTID)
                        vSQL &= " AND TxnType = '票券購買'"
                        vSQL &= " AND CardNO = " & QuotStr(psCouponNo)
                        goFC.Execute(vSQL)

                    Case "上傳交易明細取消"
                        ' For the upload cancellation, Remark also carries the check number after
                        ' a backslash.
                        vSQL = "UPDATE VCARDLOG set TxnType = '上傳交易明細被取消', Remark = " & QuotStr("作廢 :" & psCardNo & "\" & psCheckno)
                        vSQL &= " WHERE TxnDept =" & QuotStr(psRMTID)
                        vSQL &= " AND TxnType = '上傳交易明細'"
                        goFC.Execute(vSQL)

                End Select

        End Select

' Every path that leaves the Select without an error passes here. So each UPDATE, and any
' psProType other than ADD or UPDATE, returns True whether or not rows changed.
ErrExit:
        lbOK = True   '20171020 Line不讓跳出否則會中斷執行
ErrExit1:
        On Error Resume Next
        Return lbOK
ErrHandle:
        Call ErrorProc("DRADAVEX_WriteVcardLog")
        ' Errors resume at ErrExit1, past the True assignment, so they return False.
        Resume ErrExit1
        Return lbOK
    End Function

    ''' <summary>
    ''' Sends a coupon redemption, or the reversal of one, through ProcCTK and records the result in
    ''' VCardLog; psPayinfo normal means redeem and cancel means reverse. It returns True when
    ''' ProcCTK succeeds, even if the follow-up log writes fail. A failed call shows the error and
    ''' returns False.
    ''' </summary>
    Public Function DRADAVEX_CouponProcess(ByVal psCardNo As String, ByVal psCouponNo As String, ByVal psTicketQTY As String, ByRef psTxnID As String, psPayinfo As String, ByRef psCTK As UDT_CTK, psOld_RMM_TID As String) As Boolean
        On Error GoTo ErrHandle
        Dim lbOK As Boolean = False
        Dim lsMsg As String

        ' The request is filled on the caller's record, passed ByRef, so the caller can read RMSG
        ' and ErrorMsg afterwards.
        psCTK.TKAPID = "DRADAVEX2"  'Line Service 20170929
        psCTK.TxnType = "COUPREDM"
        psCTK.TKNo = psCardNo
        psCTK.CALL_TIME_OUT = 30
        psCTK.TKType = "C"
        psCTK.LINE_CardNo = psCouponNo
        psCTK.Quantity = psTicketQTY
        psCTK.LINE_PayInfo = psTxnID
        psCTK.JKOS_PayInfo = psPayinfo
        If Not ProcCTK(psCTK) Then
            frmMsg.ShowMsg(psCTK.ErrorMsg)
        Else
            Dim arrMsg() As String
            ' Element 3 of the reply is stored as TxnDept of the new row. A reply with fewer than
            ' four elements raises an error, which lands in ErrHandle with the result still False.
            arrMsg = Split(psCTK.RMSG, ",")  '20171023 Coupon銷售發動

            Select Case psPayinfo
                Case "cancel"  '票券沖正
                    lsMsg = vbCrLf & _T("票券沖正完成: ") & vbCrLf & vbCrLf
                    lsMsg &= psCTK.RMSG    'call CTK 一定要增加這一段, 在 vcardlog不寫入時, 這樣有 log 找
                    frmMsg.ShowMsg(lsMsg)

                    Call WriteAPLog(App.EXEName, _T("票券使用沖正完成"), psCouponNo & "\" & psCardNo & ":" & arrMsg(3))
                    '寫入vcardlog 票券沖正
                    If Not DRADAVEX_WriteVcardLog("票券沖正", psCardNo, psCouponNo, psTicketQTY, psTxnID, arrMsg(3), "ADD", arrMsg(3), "", "") Then
                        Call WriteAPLog(App.EXEName, _T("沖正完成後寫入VcarLog 失敗"), psCouponNo & "\" & psCardNo)
                    End If
                    '寫vcardlog 表核銷已被作廢
                    If Not DRADAVEX_WriteVcardLog("核銷沖正", psCardNo, psCouponNo, psTicketQTY, psTxnID, arrMsg(3), "UPDATE", psOld_RMM_TID, "", "") Then
                        Call WriteAPLog(App.EXEName, _T("沖正完成更新原交易VcarLog核銷資料失敗"), psCouponNo & "\" & psCardNo)
                    End If

                ' A normal redemption only adds a row. Any psPayinfo other than cancel or normal
                ' writes no log but still returns True.
                Case "normal"  '票券核銷
                    Call WriteAPLog(App.EXEName, _T("票券核銷完成"), psCouponNo & "\" & psCardNo)
                    '寫入vcardlog 票券核銷
                    If Not DRADAVEX_WriteVcardLog("票券核銷", psCardNo, psCouponNo, psTicketQTY, psTxnID, arrMsg(3), "ADD", arrMsg(3), "", "") Then
                        Call WriteAPLog(App.EXEName, _T("核銷完成後寫入VcarLog 失敗"), psCouponNo & "\" & psCardNo)
                    End If

            End Select

            lbOK = True

        End If

ErrExit:
        On Error Resume Next
        Return lbOK
ErrHandle:
        Call ErrorProc("DRADAVEX_CouponProcess")
        Resume ErrExit
        Return lbOK
    End Function

    ''' <summary>
    ''' Adds health coins to a member with a POINTADD request. In this module it is used for
    ''' reversals (psFunctionType 沖正), where the quantity can be negative. It returns True when the
    ''' call succeeds. Messages, app logs and VCardLog writes happen only for that reversal type.
    ''' </summary>
    Public Function HIQbm_PointADD(ByVal psCardNo As String, ByVal psPointTxnID As String, ByVal psPointCode As String, ByVal psPointQTY As String, ByVal psExpireDate As String, ByVal psTxnID As String,
                                   ByRef psuCTK As UDT_CTK, ByRef psNote As String, ByVal psFunctionType As String, psRMM_TID As String) As Boolean
        On Error GoTo ErrHandle

        Dim lbOK As Boolean = False
        Dim lsMsg As String
        Dim lsArrMsg() As String

        psuCTK.LINE_PayInfo = ""  'CTK 會檢查是否null字串
        psuCTK.TKAPID = "DRADAVEX2"  'Line Service 20170929
        psuCTK.TxnType = "POINTADD"
        ' Payload order: C, card, point transaction id, point code, quantity, expiry, transaction
        ' id, note.
        psuCTK.LINE_PayInfo = "C," & psCardNo & "," & psPointTxnID & "," & psPointCode & "," & psPointQTY & "," & psExpireDate & "," & psTxnID & "," & psNote
        psuCTK.CALL_TIME_OUT = 30

        If Not ProcCTK(psuCTK) Then
            Select Case psFunctionType
                Case "沖正"
                    lsMsg = vbCrLf & "健康幣沖正作業發動失敗" & vbCrLf & vbCrLf
                    lsMsg &= "請重新操作, 錯誤訊息 : " & vbCrLf & vbCrLf
                    lsMsg &= psuCTK.ErrorMsg
                    frmMsg.ShowMsg(lsMsg)

                    Call WriteAPLog(App.EXEName, "沖正健康幣CTK錯誤", psRMM_TID & "\" & psCardNo)

            End Select

        Else
            Select Case psFunctionType
                Case "沖正"
                    lsMsg = vbCrLf & " 健康幣沖正 : " & psPointQTY & vbCrLf & vbCrLf
                    lsMsg &= " 健康幣沖正成功" & vbCrLf & vbCrLf  '20170929
                    lsMsg &= psuCTK.RMSG    'call CTK 一定要增加這一段, 在 vcardlog不寫入時, 這樣有 log 找
                    frmMsg.ShowMsg(lsMsg)

                    Call WriteAPLog(App.EXEName, _T("健康幣沖正成功"), psCardNo & "\" & psPointQTY)

                    ' The new row takes reply element 2 as RefCheckNo and element 3 as TxnDept.
                    ' The UPDATE that follows relabels the original deduction, whose TxnDept
                    ' equals psRMM_TID.
                    lsArrMsg = Split(psuCTK.RMSG, ",")
                    '寫入vcardlog 健康幣沖正
                    If Not DRADAVEX_WriteVcardLog("健康幣沖正", psCardNo, "HI-QPoint001", psPointQTY, lsArrMsg(2), lsArrMsg(3), "ADD", lsArrMsg(3), "", "") Then
                        Call WriteAPLog(App.EXEName, _T("健康幣沖正完成後寫入VcarLog 失敗"), psCardNo & "\" & psPointQTY)
                    End If
                    '寫vcardlog 表沖正已被履行過
                    If Not DRADAVEX_WriteVcardLog("健康幣沖正", psCardNo, "HI-QPoint001", psPointQTY, psPointTxnID, lsArrMsg(3), "UPDATE", psRMM_TID, "", "") Then
                        Call WriteAPLog(App.EXEName, _T("沖正完成更新原交易VcarLog核銷資料失敗"), psRMM_TID & "\" & psPointQTY)
                    End If
            End Select
            lbOK = True
        End If

ErrExit:
        On Error Resume Next
        Return lbOK
ErrHandle:
        Call ErrorProc("DRADAVEX_PointCancel")
        Resume ErrExit
        Return lbOK

    End Function

    ''' <summary>
    ''' Deducts health coins with a POINTRED request and, on success, records the deduction in
    ''' VCardLog. psTxnID is set from the current time as yyMMddHHmmss, so 14:05:09 gives an id
    ''' ending in 140509. It is returned to the caller and fills both id slots of the payload.
    ''' </summary>
    Public Function DRADAVEX_PointRedeem(ByVal psCardNo As String, _
                                    ByVal psPoint_Code As String, _
                                    ByVal psTransactionType As String, _
                                    ByVal psRedeemUnit As String, _
                                    ByVal psQuantity As String, _
                                    ByVal psNote As String, _
                                    ByRef psuCTK As UDT_CTK, _
                                    ByRef psTxnID As String) As Boolean
        On Error GoTo ErrHandle
        Dim lsArrMsg() As String
        Dim lbOK As Boolean = False
        Dim lsMsg As String
        psTxnID = Format(Now, "yyMMddHHmmss")

        psuCTK.LINE_PayInfo = ""   '20171023 CTK 會檢核是否null
        psuCTK.TKAPID = "DRADAVEX2"  'Line Service 20170929

        psuCTK.TxnType = "POINTRED"
        ' Payload order: C, card, txn id, point code, txn id again, transaction type, redeem unit,
        ' quantity, note.
        psuCTK.LINE_PayInfo = "C," & psCardNo & "," & psTxnID & "," & psPoint_Code & "," & psTxnID & "," & psTransactionType & "," & psRedeemUnit & "," & psQuantity & "," & psNote
        psuCTK.CALL_TIME_OUT = 30

        If Not ProcCTK(psuCTK) Then
            lsMsg = vbCrLf & " 健康幣抵扣失敗" & vbCrLf & vbCrLf
            lsMsg &= psuCTK.ErrorMsg & vbCrLf & vbCrLf
            lsMsg &= psuCTK.RMSG  'call CTK 一定要增加這一段, 在 vcardlog不寫入時, 這樣有 log 找
            frmMsg.ShowMsg(lsMsg)
            Call WriteAPLog(App.EXEName, _T("健康幣兌換失敗"), psCardNo & "\" & psQuantity)

        Else
            lsMsg = vbCrLf & " 健康幣抵扣 : " & psQuantity & vbCrLf & vbCrLf
            lsMsg &= " 健康幣抵扣成功" & vbCrLf & vbCrLf  '20170929
            lsMsg &= psuCTK.RMSG    'call CTK 一定要增加這一段, 在 vcardlog不寫入時, 這樣有 log 找
            frmMsg.ShowMsg(lsMsg)

            Call WriteAPLog(App.EXEName, _T("健康幣兌換成功"), psCardNo & "\" & psQuantity)

            ' The new row stores reply element 2 as RefCheckNo and element 3 as TxnDept.
            ' HIQbm_VoidCheckItem later finds this deduction by exactly these two values, taken
            ' from the order row's remark.
            lsArrMsg = Split(psuCTK.RMSG, ",")
            '寫入vcardlog 健康幣抵扣
            If Not DRADAVEX_WriteVcardLog("健康幣抵扣", psCardNo, "HI-QPoint001", psQuantity, lsArrMsg(2), lsArrMsg(3), "ADD", lsArrMsg(3), "", "") Then
                Call WriteAPLog(App.EXEName, _T("健康幣抵扣完成後寫入VcarLog 失敗"), psCardNo & "\" & psQuantity)
            End If

            lbOK = True

        End If

ErrExit:
        On Error Resume Next
        Return lbOK
ErrHandle:
        Call ErrorProc("DRADAVEX_PointRedeem")
        Resume ErrExit
        Return lbOK
    End Function

    ''' <summary>
    ''' Uploads a check's items, service charge and discount as one UPLOADTX request. On success it
    ''' logs the upload in VCardLog so HIQbm_VoidUploadDetail can cancel it later. It returns True
    ''' only when ProcCTK succeeds.
    ''' </summary>
    Public Function HIQbm_UploadDetail(psRec As OCHECK, psTxnAmt As String) As Boolean
        On Error GoTo ErrHandle
        Dim loRs, loRs1 As FitsRS
        Dim lbOK As Boolean = False
        Dim lsMsg, lsMsg1 As String
        Dim lsArrMsg() As String
        Dim lsData As String = ""
        Dim lsInvNo As String
        Dim lsInvAmt As String
        Dim lsPayType As String
        Dim lsPayType2 As String = ""
        Dim lsSAmt, lsDiscount, lsItemCode As String
        Dim lsChecknoAmt As Integer
        Dim lsSamtAmt, lsDiscountAmt As String
        Dim lsEmpId As String = ""
        Dim lyChecknoType As String
        Dim lnCnt As Integer
        Dim lnSAmt As Decimal = 0
        Dim lsItemName As String
        Dim lsPos As Integer
        Dim lsAmt As String

        'Line Service 20170929
        Dim uCTK As UDT_CTK
        uCTK.TKAPID = "DRADAVEX2"
        uCTK.TxnType = "UPLOADTX"
        uCTK.CALL_TIME_OUT = 30
        uCTK.TKType = "C"

        lsSAmt = psRec.Service
        lsDiscount = psRec.Discount
        loRs1 = goFC.Execute()

        goFC.SQL = "select * from INVOICE where CheckNo = " & QuotStr(psRec.CheckNo)
        loRs1 = goFC.Execute()

        ' Without an invoice row, the invoice number is sent empty and the invoice amount as 0.
        If Not loRs1.EOF Then
            lsInvNo = loRs1("InvNo")
            lsInvAmt = loRs1("InvAmt")
        Else
            lsInvNo = ""
            lsInvAmt = "0"
        End If

        ' An empty PayType is reported as cash, 1 as credit card, and every other code as other.
        Select Case psRec.PayType
            Case ""
                lsPayType = "現金"
            Case "1"
                lsPayType = "信用卡"
            Case Else
                lsPayType = "其他"
        End Select

        loRs = goFC.Execute()
        ' Open-day order rows are grouped by name, code, type and price with quantities summed, so
        ' repeated lines of one item become a single entry.
        goFC.SQL = "select itemname, sum(Qty) as SumQty, itemcode, typeno, price from orderi where opdate is null  and refcheckno = " & QuotStr(psRec.CheckNo) & " group by itemname, itemcode, typeno, price"
        loRs = goFC.Execute
        lnCnt = 0
        ' The net amount starts from psTxnAmt, and the price of each 5000 gift-voucher group,
        ' times its quantity, is subtracted. Example: 6200 with one such voucher priced
        ' 5000 gives 1200.
        lsChecknoAmt = CInt(ValFS(psTxnAmt))
        Do Until loRs.EOF
            '扣除5000面額券
            If loRs.Item("ItemName") = "HiQ禮物券(5000面額)" Then
                lsChecknoAmt = lsChecknoAmt - ValFS(loRs.Item("price")) * ValFS(loRs.Item("SumQty"))
            End If
            ' An empty item code is sent as a dash so the field between separators is never blank.
            If loRs.Item("Itemcode") = "" Then
                lsItemCode = "-"
            Else
                lsItemCode = loRs.Item("ItemCode")
            End If

            ' Groups whose quantity sums to zero are left out of the detail. lnCnt counts only
            ' the items written.
            If loRs.Item("SumQty") = "0" Then
            Else
                If lnCnt > 0 Then lsData &= "@"
                ' Entries take the form name|code|type|price|price|quantity and are joined by @.
                ' Two units of an item priced 100 give name|code|type|100|100|2.
                lsData &= loRs.Item("ItemName") & "|" & lsItemCode & "|" & loRs.Item("TypeNo") & "|" & loRs.Item("Price") & "|" & loRs.Item("Price") & "|" & loRs.Item("SumQty")
                lnCnt += 1
            End If
            loRs.MoveNext()
        Loop

        ' A non-zero service charge is appended as its own entry with quantity 1.
        If lsSAmt <> "0" Then
            lsData &= "@服務費|service|0|" & lsSAmt & "|" & lsSAmt & "|1"
        End If

        If lsDiscount <> "0" Then
            ' The discount is negated by prefixing a minus sign, so 50 becomes -50, and is
            ' appended as one entry with quantity 1.
            lsDiscount = "-" & lsDiscount
            lsData &= "@總價折扣|Discount|0|" & lsDiscount & "|" & lsDiscount & "|1"  '20170915 增加QTy = 1
        End If

        '20170828  增加等於0的券
        uCTK.LINE_PayInfo = "," & psRec.VIPNO & "," & psRec.CheckNo & ",normal," & lsInvNo & "," & lsEmpId & "," & lsInvAmt & "," & psTxnAmt & "," & lsChecknoAmt & "," & lsPayType & "," & lsPayType2 & ","  'Line Service 20170929   主要是count = 3 的json
        uCTK.LINE_PayInfo &= lsData  'Line Service 20170929

        If Not ProcCTK(uCTK) Then  'Line Service 20170929
            frmMsg.ShowMsg(uCTK.ErrorMsg)
            Call WriteAPLog(App.EXEName, _T("CTK上傳交易明細失敗"), psRec.CheckNo & "\" & psRec.VIPNO)
        Else
            lsArrMsg = Split(uCTK.RMSG, ",")

            '寫入vcardlog 上傳交易明細
            If Not DRADAVEX_WriteVcardLog("上傳交易明細", psRec.VIPNO, psRec.CheckNo, "", lsInvNo, lsArrMsg(3), "ADD", "", lsInvAmt, "") Then
                Call WriteAPLog(App.EXEName, _T("上傳交易明細失敗"), lsInvNo & "\" & psRec.CheckNo & ":" & lsInvAmt & ":" & lsArrMsg(3))
            End If

            lsMsg1 = vbCrLf & _T("CTK上傳會員交易明細成功")
            frmMsg.ShowMsg(lsMsg1)
            Call WriteAPLog(App.EXEName, _T("CTK上傳交易明細成功"), psRec.CheckNo & "\" & psRec.VIPNO)
            lbOK = True
        End If

ErrExit:
        On Error Resume Next
        Return lbOK
ErrHandle:
        Call ErrorProc("HIQbm_UploadDetail")
        Resume ErrExit
        Return lbOK
    End Function

    ''' <summary>
    ''' Takes the card and coupon numbers from a scanned QR string by splitting on double quotes and
    ''' reading fixed pieces. A string with 24 quotes splits into 25 pieces (UBound 24) and yields
    ''' the card from piece 23 with an empty coupon. More than 26 quotes also yield the coupon from
    ''' piece 27. Any other count shows a format error and returns False.
    ''' </summary>
    Public Function DRADAVEX_ParseJSON(ByVal sQRCode As String, ByRef psCardNo As String, ByRef psCouponNo As String) As Boolean
        On Error GoTo ErrHandle
        Dim lbOK As Boolean = False
        Dim rStr As String

        Dim arrMsg() As String
        arrMsg = Split(sQRCode, """")
        If UBound(arrMsg) <= 26 Then
            If UBound(arrMsg) = 24 Then
                psCardNo = arrMsg(23)
                psCouponNo = ""
            Else
                rStr = "條碼格式錯誤, 請重新掃描手機條碼"
                frmMsg.ShowMsg(rStr)
                Exit Function
            End If
        Else
            psCardNo = arrMsg(23)
            psCouponNo = arrMsg(27)
        End If
        lbOK = True
ErrExit:
        On Error Resume Next
        Return lbOK

ErrHandle:
        Call ErrorProc("DRADAVEX_ParseJSON")
        Resume ErrExit
        Return lbOK
    End Function

    ''' <summary>
    ''' Reverses a ticket purchase with a COUPVOID request that carries a fresh timestamp id. On
    ''' success it adds a reversal row and relabels the original purchase row, found by psRMMTID and
    ''' the coupon number in reply element 4. It returns True only when ProcCTK succeeds.
    ''' </summary>
    Public Function HIQbm_CouponSendCancel(psCardNo As String, psCoupon_NO As String, ByRef psRMMTID As String) As Boolean
        On Error GoTo ErrHandle
        Dim lbOK As Boolean = False
        Dim lsArrMsg() As String
        Dim lsMsg As String
        Dim lsTxnID As String = Format(Now, "yyMMddHHmmss")

        'Line Service 20170929
        Dim uCTK As UDT_CTK
        uCTK.TKAPID = "DRADAVEX2"
        uCTK.TxnType = "COUPVOID"
        ' Payload order: C, card, timestamp id, coupon number.
        uCTK.LINE_PayInfo = "C," & psCardNo & "," & lsTxnID & "," & psCoupon_NO
        uCTK.CALL_TIME_OUT = 30

        If Not ProcCTK(uCTK) Then
            lsMsg = vbCrLf & _T("票券沖正 失敗") & vbCrLf & vbCrLf
            lsMsg &= uCTK.ErrorMsg & vbCrLf & vbCrLf
            lsMsg &= uCTK.RMSG
            frmMsg.ShowMsg(lsMsg)
            Call WriteAPLog(App.EXEName, _T("票券沖正失敗"), psCardNo & "\" & psCoupon_NO & ":" & psRMMTID)

        Else
            lsArrMsg = Split(uCTK.RMSG, ",")

            lsMsg = vbCrLf & _T("票券沖正 : ") & psCoupon_NO & vbCrLf & vbCrLf
            lsMsg &= _T("沖正成功") & vbCrLf & vbCrLf
            lsMsg &= uCTK.RMSG
            frmMsg.ShowMsg(lsMsg)

            Call WriteAPLog(App.EXEName, _T("票券購買沖正成功"), psCardNo & "\" & psCoupon_NO & ":" & lsArrMsg(3))
            '寫入vcardlog 票券銷售沖正
            If Not DRADAVEX_WriteVcardLog("票券銷售發動沖正", psCardNo, lsArrMsg(4), "1", lsArrMsg(2), lsArrMsg(3), "ADD", lsArrMsg(3), "", "") Then
                Call WriteAPLog(App.EXEName, _T("健康幣沖正完成後寫入VcarLog 失敗"), psCardNo & "\" & psCoupon_NO & ":" & lsArrMsg(3))
            End If
            '換sysdate mmrm_tid不寫入, 票券銷售沖正票已被作廢
            If Not DRADAVEX_WriteVcardLog("票券銷售沖正", psCardNo, lsArrMsg(4), "1", lsArrMsg(2), lsArrMsg(3), "UPDATE", psRMMTID, "", "") Then
                Call WriteAPLog(App.EXEName, _T("票券沖正後寫入VcarLog 失敗"), psCardNo & "\" & psCoupon_NO & ":" & lsArrMsg(3))
            End If

            lbOK = True

        End If

ErrExit:
        On Error Resume Next
        Return lbOK
ErrHandle:
        Call ErrorProc("HIQbm_CouponSendCancel")
        Resume ErrExit
        Return lbOK

    End Function

    ''' <summary>
    ''' Undoes, before a check is voided, everything it did with the member service. It reverses
    ''' ticket purchases, coupon redemptions, health-coin deductions and health-coin exchanges, then
    ''' offers the stored-value reversal. Each reversed order row gets a Remark ending in the void
    ''' marker so a repeated void skips it. psFlag becomes Y, and HIQbm_VoidFlagCheck SET is called,
    ''' whenever any single reversal succeeds.
    ''' </summary>
    Public Function HIQbm_VoidCheckItem(ByVal psCheckNo As String, ByRef psFlag As String) As Boolean
        On Error GoTo ErrHandle
        Dim lbOK As Boolean = False
        Dim lbVcardPoint As Boolean = False  '有儲值卡加值
        Dim lbVcardAdd As Boolean = False  '有儲值卡付款
        Dim lbRedeemPoint As Boolean = False  '有健康幣
        Dim lsMsg, lsOpt As String
        Dim loRs, loRs1 As FitsRS
        Dim lsItemName As String
        Dim lsServType As String
        Dim lsChecknoValue As String
        Dim lbMGTicket As Boolean = False
        Dim lbTicketSell As Boolean = False
        Dim lbTicketRedeem As Boolean = False
        Dim lsArrMsg() As String
        Dim lbTicketRedeemResult As Boolean = True
        Dim lbRedeemPointResult As Boolean = True
        Dim lbvcardPointResult As Boolean = True
        Dim lsTxnDept As String
        Dim lsCheckNbr As String
        Dim lsPointTxnID As String = "HI-QPoint001"
        Dim lsPointTxnType As String
        Dim lsCancelExpireDate As String = "2026/12/31 23:59:59"
        Dim lsFunctiontype As String = "沖正"
        Dim lnRmmpoint As String
        Dim lnDradaVexPoint As Integer
        Dim lsCardNo As String
        Dim lsCouponNo As String
        Dim lsRQty As String
        Dim lsTxnID As String
        Dim lsVoidAmt As String
        Dim lsCheckAmt As String
        Dim lsTxnAmt As String
        Dim lsRNo As String
        Dim luCTK As UDT_CTK
        Dim lbDoVoid As Boolean = False
        Dim lsVCardCouponNo As String
        Dim lsVcardRQty As String
        Dim lsVcardTxnID As String
        Dim lsVcardPointQty As String

        psFlag = "N"

        lbTicketRedeemResult = True  '有使用票券
        lbRedeemPointResult = True  '使用健康幣
        lbvcardPointResult = True 'for 使用儲值卡
        lbVcardPoint = False
        lsChecknoValue = psCheckNo

        vSQL = "Select * FROM ORDERI "
        vSQL &= "WHERE RefCheckNo = " & QuotStr(lsChecknoValue)
        loRs = goFC.Execute(vSQL)
        ' All order rows of the check are read, with no opdate filter; each branch either moves to
        ' the next row itself or falls through to the voucher check at the bottom.
        Do Until loRs.EOF
            lsRNo = loRs.Item("rNo")

            '20180529 對oline作廢沒有處理
            If loRs.Item("itemname") = "生活館健康大使" Then
                loRs.MoveNext()
                Continue Do
            End If

            '20171120 有購買票券
            If Mid(loRs.Item("Tblname"), 1, 4) = "票券購買" Or loRs.Item("itemname") = "褐藻生活館商品抵用券面額500元" Then
                ' A Remark whose last four characters are either cancel marker was handled
                ' earlier, by the cashier or by a previous void, and is skipped.
                If RightFS(loRs.Item("remark"), 4) = "操作取消" Or RightFS(loRs.Item("remark"), 4) = "作廢取消" Then
                    loRs.MoveNext()
                    Continue Do
                Else
                    lsMsg = vbCrLf & _T("本帳單有票券購買, 必須先進行取消購買票券沖正作業")
                    frmMsg.ShowMsg(lsMsg)

                    lsArrMsg = Split(loRs.Item("remark"), "~")  '記錄<卡號>~<rmm_tid>

                    lsCardNo = lsArrMsg(0)

                    '沖正票券購買
                    vSQL = "SELECT * "
                    vSQL &= "FROM VCARDLOG "
                    vSQL &= "WHERE CardNo = " & QuotStr(lsArrMsg(0))
                    vSQL &= " AND TxnType = '票券購買'"
                    loRs1 = goFC.Execute(vSQL)

                    If Not loRs1.EOF Then
                        lsCouponNo = loRs1.Item("Remark") & ""
                        lnRmmpoint = loRs1.Item("TxnPoint")
                        lsTxnID = Format(Now, "yyMMddHHmmss")

                        lsTxnDept = loRs1.Item("TxnDept") & ""

                        '20171130 計入健康幣抵扣一起開單執行
                        If Not HIQbm_CouponSendCancel(lsCouponNo, lsCardNo, lsTxnDept) Then
                            lsMsg = vbCrLf & _T("作廢帳單, 票券購買沖正發動失敗, 請重新作廢")
                            frmMsg.ShowMsg(lsMsg)
                            ' A failed purchase reversal marks the overall result False but lets
                            ' the loop go on to the other rows.
                            lbTicketRedeemResult = False  ' 20180427 票券購買沖正有不成功時不執行銷售作業
                            loRs.MoveNext()
                            Continue Do
                        Else

                            HIQbm_VoidFlagCheck(psCheckNo, "SET")
                            psFlag = "Y"
                            '增加 '已執行過' 的mark
                            vSQL = "UPDATE ORDERI set Remark = " & QuotStr(lsCardNo & "~" & "作廢取消")
                            vSQL &= " WHERE RNO =" & QuotStr(lsRNo)
                            goFC.Execute(vSQL)
                            Call WriteAPLog(App.EXEName, _T("票券購買作廢完成"), lsArrMsg(1) & "\" & lsArrMsg(0))

                        End If

                    Else
                        lsMsg = _T("無對應票券購買交易資料: VCardLog, 請與資訊部門聯繫 : ") & lsArrMsg(1)
                        frmMsg.ShowMsg(lsMsg)
                        Call WriteAPLog(App.EXEName, _T("票券購買無對應vCardLog"), lsArrMsg(1) & "\" & lsArrMsg(0))
                        lbTicketRedeemResult = False  ' 20180427 票券沖正沒有對應資料時不執行銷售作業
                        loRs.MoveNext()
                        Continue Do
                    End If

                End If

            End If
            'END 20171120 有購買票券

            lsItemName = loRs.Item("ItemName")
            Select Case loRs.Item("typeno")
                ' These type numbers mark a redeemed coupon; its Remark holds coupon~rmm_tid.
                Case "97", "98", "988", "989"   '20170221 有使用票券
                    If RightFS(loRs.Item("remark"), 4) = "操作取消" Or RightFS(loRs.Item("remark"), 4) = "作廢取消" Then
                        loRs.MoveNext()
                        Continue Do
                        '20171013 票券作廢後沒有更新remark 造成票券抵扣又被作廢執行, 抓到執行中的rno
                    Else
                        lsMsg = vbCrLf & _T("本帳單有使用票券, 必須先進行抵扣沖正作業")
                        frmMsg.ShowMsg(lsMsg)
                        lsArrMsg = Split(loRs.Item("remark"), "~")  '記錄<票券序號><rmm_tid>

                        '沖正票券抵扣
                        vSQL = "SELECT * "
                        vSQL &= "FROM VCARDLOG "
                        ' Remark part 1 is the redemption's transaction id, which the redemption
                        ' row stores as TxnDept.
                        vSQL &= "WHERE TxnDept = " & QuotStr(lsArrMsg(1))
                        vSQL &= " AND TxnType = '票券核銷'"
                        loRs1 = goFC.Execute(vSQL)

                        If Not loRs1.EOF Then
                            lsCouponNo = loRs1.Item("Remark") & ""
                            lsCardNo = loRs1.Item("Cardno") & ""
                            lsRQty = loRs1.Item("TxnPoint")
                            lsTxnID = Format(Now, "yyMMddHHmmss")

                            lsTxnDept = lsArrMsg(1)

                            ' The logged Remark, CardNo and TxnPoint are passed to
                            ' DRADAVEX_CouponProcess in cancel mode. lsTxnDept tells it which
                            ' redemption row to relabel.
                            If Not DRADAVEX_CouponProcess(lsCouponNo, lsCardNo, lsRQty, lsTxnID, "cancel", luCTK, lsTxnDept) Then   '20170929 Line Service
                                Call WriteAPLog(App.EXEName, "沖正票券發動CTK錯誤", lsCardNo & "\" & lsCouponNo)
                                ' Unlike the other reversals, a failure here leaves the whole
                                ' routine at once with False; later rows and the stored-value step
                                ' are not handled.
                                GoTo ErrExit
                            Else
                                HIQbm_VoidFlagCheck(psCheckNo, "SET")
                                psFlag = "Y"
                            End If

                        Else
                            lsMsg = _T("無對應沖正票券資料, 請與資訊部門聯繫 : ") & lsCardNo
                            frmMsg.ShowMsg(lsMsg)
                            lsMsg = _T("票券沖正作業, ") & lsTxnID & ": Coupon_id:" & lsCardNo & _T(" : VCardLog 無對應資料")
                            Call WriteLog(lsMsg)
                            Call WriteAPLog(App.EXEName, _T("沖正票券無對應vCardLog"), lsCardNo & "\" & lsCouponNo)
                            GoTo ErrExit
                        End If
                        '票券作廢後更新remark記錄<票券序號>~<rmm_tid><作廢取消>
                        vSQL = "UPDATE ORDERI set Remark = " & QuotStr(lsArrMsg(0) & "~" & "作廢取消")
                        vSQL &= " WHERE RNO =" & QuotStr(lsRNo)
                        goFC.Execute(vSQL)
                    End If
            End Select

            Select Case lsItemName
                Case "儲值卡加值"
                    '退回代儲值卡加值
                    lbVcardPoint = True

                Case "健康幣抵扣"
                    If RightFS(loRs.Item("remark"), 4) = "操作取消" Or RightFS(loRs.Item("remark"), 4) = "作廢取消" Then
                        loRs.MoveNext()
                        Continue Do
                    Else
                        lsMsg = vbCrLf & _T("本帳單有健康幣抵扣, 必須先進行抵扣沖正作業")
                        frmMsg.ShowMsg(lsMsg)

                        ' The remark here holds rmm_tid first and the reference id second, the
                        ' reverse of the ticket-purchase remark.
                        lsArrMsg = Split(loRs.Item("remark"), "~")  '記錄<rmm_tid><卡號>

                        lsCardNo = lsArrMsg(0)

                        '沖正健康幣抵扣
                        vSQL = "SELECT * "
                        vSQL &= "FROM VCARDLOG "
                        vSQL &= "WHERE TxnDept = " & QuotStr(lsArrMsg(0))
                        vSQL &= " AND RefCheckNo = " & QuotStr(lsArrMsg(1))
                        vSQL &= " AND TxnType = '健康幣抵扣'"
                        loRs1 = goFC.Execute(vSQL)

                        If Not loRs1.EOF Then
                            lsCouponNo = loRs1.Item("Remark") & ""
                            lnRmmpoint = loRs1.Item("TxnPoint")
                            ' NextPointTxnID never repeats the id it handed out just before, so
                            ' two reversals in the same second get different ids.
                            lsTxnID = NextPointTxnID()

                            lsTxnDept = loRs1.Item("TxnDept") & ""

                            ' The logged TxnPoint is sent as a positive quantity, adding the
                            ' deducted coins back to the card from Remark.
                            If Not HIQbm_PointADD(lsCouponNo, lsTxnID, "Hi-QPoint001", lnRmmpoint, "2026/12/13 23:59:59", lsTxnID, luCTK, "-", "沖正", lsTxnDept) Then
                                lbRedeemPointResult = False
                                loRs.MoveNext()
                                Continue Do
                            Else
                                HIQbm_VoidFlagCheck(psCheckNo, "SET")
                                psFlag = "Y"
                                vSQL = "UPDATE ORDERI set Remark = " & QuotStr(lsArrMsg(0) & "~" & "作廢取消")
                                vSQL &= " WHERE RNO =" & QuotStr(lsRNo)
                                goFC.Execute(vSQL)
                                Call WriteAPLog(App.EXEName, _T("健康幣作廢完成"), lsArrMsg(0) & "\" & lsCouponNo)

                            End If

                        Else
                            lsMsg = _T("無對應作廢健康幣交易資料: VCardLog, 請與資訊部門聯繫 : ") & lsArrMsg(0)
                            frmMsg.ShowMsg(lsMsg)
                            Call WriteAPLog(App.EXEName, _T("健康幣最廢無對應vCardLog"), lsArrMsg(0) & "\" & lsCouponNo)
                            lbRedeemPointResult = False
                            loRs.MoveNext()
                            Continue Do

                        End If

                    End If

                Case "健康幣兌換"
                    ' Exchange rows add qty × price to one running total; rows of 2 × 50 and 1 ×
                    ' 30 give 130.
                    lnDradaVexPoint += ValFS(loRs.Item("qty")) * ValFS(loRs.Item("price"))
                    loRs.MoveNext()
                    ' Exchange rows skip the gift-voucher check at the bottom of the loop.
                    Continue Do

            End Select
            '20171113 增加是否有墨攻禮卷
            lsServType = loRs.Item("ServType")
            Select Case lsServType
                Case "T00Y", "T00N"
                    lbMGTicket = True
            End Select
            'END 20171113

            loRs.MoveNext()

        Loop

        If lnDradaVexPoint <> 0 Then
            lsMsg = vbCrLf & _T("本帳單有健康幣兌換作業") & vbCrLf & vbCrLf
            lsMsg &= _T("將發動健康幣兌換沖正作業")
            frmMsg.ShowMsg(lsMsg)
            ' The total is negated before sending, so the 130 of the example goes out as -130 for
            ' the check's VIP number.
            lnDradaVexPoint = lnDradaVexPoint * -1
            lsTxnID = NextPointTxnID()

            vSQL = "Select * FROM OCHECK "
            vSQL &= "WHERE CheckNo = " & QuotStr(lsChecknoValue)
            loRs = goFC.Execute(vSQL)

            If Not loRs.EOF Then
                lsCardNo = loRs.Item("vipno")
                If Not HIQbm_PointADD(lsCardNo, lsTxnID, "Hi-QPoint001", lnDradaVexPoint, "2026/12/13 23:59:59", lsTxnID, luCTK, "-", "沖正", lsTxnDept) Then
                    lbRedeemPointResult = False

                Else
                    HIQbm_VoidFlagCheck(psCheckNo, "SET")
                    psFlag = "Y"

                End If

            End If

        End If


        vSQL = "Select * FROM OCHECK "
        vSQL &= "WHERE CheckNo = " & QuotStr(lsChecknoValue)
        loRs = goFC.Execute(vSQL)

        ' This block repeats the stored-value test of DRADAVEXVoidCheckItem on the same check row.
        If loRs.Item("PayAmt2") <> "0" Then
            lbVcardAdd = True
        End If

        If lbVcardPoint Or lbVcardAdd Then
            If lbVcardPoint Then
                lsMsg = "有儲值卡加值, 請確定是否要發動儲值卡沖正(加值取消)作業, 請準備好手機 QRCode"
            Else
                lsMsg = "有儲值卡付款作業, 請確定是否要發動儲值卡退貨作業, 請準備好手機 QRCode" & vbCrLf & vbCrLf
                lsMsg &= "本次消費的健康幣積點取消作業請至後臺調整"
            End If
            ' Declining here returns False even when earlier reversals succeeded and psFlag is
            ' already Y.
            If Not frmSure.ShowMsg(lsMsg) Then
                GoTo ErrExit
            Else
                '20171225 改發動儲值卡沖正作業
                If Not VoidVCardByCheck(psCheckNo) Then
                    lsMsg = "沖正失敗"
                    frmMsg.ShowMsg(lsMsg)
                End If
            End If
        End If

        If lbMGTicket Then
            lsMsg = "有墨攻禮券, 完成作廢請手動取消墨攻禮券"
            frmMsg.ShowMsg(lsMsg)
        End If

        If lbTicketSell Then
            lsMsg = "有TK禮券, 完成作廢後, 請至BHQ票券後台執行取銷作業"
            frmMsg.ShowMsg(lsMsg)
        End If


        ' The result is True only when no ticket-purchase or health-coin reversal failed. A failed
        ' stored-value reversal only shows a message.
        If Not lbTicketRedeemResult Or Not lbRedeemPointResult Then
            lbOK = False
        Else
            lbOK = True
        End If

ErrExit:
        On Error Resume Next
        Return lbOK
ErrHandle:
        Call ErrorProc("HIQbm_VoidCheckItem")
        Resume ErrExit
        Return lbOK

    End Function

    ''' <summary>
    ''' Cancels an uploaded check detail. It finds the row HIQbm_UploadDetail logged, whose CardNo
    ''' is the check number, and sends UPLOADCA with the VIP number kept in that row's Remark. It
    ''' then adds a cancellation row and relabels the original by its TxnDept. It returns False when
    ''' no upload row exists or the call fails.
    ''' </summary>
    Public Function HIQbm_VoidUploadDetail(ByVal psCheckNo As String, psCardNo As String) As Boolean
        On Error GoTo ErrHandle
        Dim lbOK As Boolean = False
        Dim loRs As FitsRS
        Dim lsMsg As String
        Dim lsChecknoValue As String
        Dim lsTxnAmt As String
        Dim lsInvNo As String
        Dim lsTxnDate As String
        Dim lsTxnDept As String
        Dim lsArrMsg() As String
        Dim lsRemark As String
        Dim luCTK As UDT_CTK

        lsChecknoValue = psCheckNo

        vSQL = "SELECT * "
        vSQL &= "FROM VCARDLOG "
        vSQL &= "WHERE Cardno = " & QuotStr(lsChecknoValue)
        vSQL &= " AND TxnType = '上傳交易明細'"
        loRs = goFC.Execute(vSQL)

        If Not loRs.EOF Then
            lsTxnAmt = loRs.Item("TxnAmt") & ""
            lsRemark = loRs.Item("Remark") & ""
            lsTxnDept = loRs.Item("TxnDept") & ""
            lsInvNo = loRs.Item("refcheckno") & ""
            lsTxnDate = Format(Now, "yyMMddHHmmss")

            'Line Service 20170929
            luCTK.TKAPID = "DRADAVEX2"
            luCTK.TxnType = "UPLOADCA"

            ' Payload order: C, VIP number, current timestamp, mode cancel, check number, logged
            ' amount.
            luCTK.LINE_PayInfo = "C," & lsRemark & "," & lsTxnDate & ",cancel," & lsChecknoValue & "," & lsTxnAmt
            luCTK.CALL_TIME_OUT = 30

            If Not ProcCTK(luCTK) Then
                lsMsg = vbCrLf & _T("交易明細上傳取消 失敗") & vbCrLf & vbCrLf
                lsMsg = lsMsg & luCTK.ErrorMsg & vbCrLf & vbCrLf
                lsMsg = lsMsg & luCTK.RMSG
                frmMsg.ShowMsg(lsMsg)
                Call WriteAPLog(App.EXEName, _T("交易明細取消上傳失敗"), lsChecknoValue & "\" & psCardNo & ":" & lsTxnAmt)

                Exit Function
            End If

            lsArrMsg = Split(luCTK.RMSG, ",")
            lsMsg = vbCrLf & _T("帳單號碼 : ") & lsChecknoValue & vbCrLf
            lsMsg = lsMsg & _T("金額 : ") & lsTxnAmt & vbCrLf & vbCrLf

            lsMsg = lsMsg & _T("交易取消上傳成功") & vbCrLf & vbCrLf
            lsMsg = lsMsg & luCTK.RMSG
            frmMsg.ShowMsg(lsMsg)

            Call WriteAPLog(App.EXEName, _T("交易明細上傳取消成功"), lsChecknoValue & "\" & psCardNo & ":" & lsTxnAmt)

            '寫vcardlog 上傳交易明細取消
            If Not DRADAVEX_WriteVcardLog("交易明細發動取消", lsRemark, lsChecknoValue, "", lsInvNo, lsArrMsg(3), "ADD", "", lsTxnAmt, psCheckNo) Then
                Call WriteAPLog(App.EXEName, _T("取消上傳交易寫入vCardLog失敗"), lsInvNo & "\" & lsChecknoValue & ":" & lsTxnAmt & ":" & lsArrMsg(3))
            End If
            '寫vcardlog 上傳交易明細取消
            If Not DRADAVEX_WriteVcardLog("上傳交易明細取消", lsRemark, lsChecknoValue, "", lsInvNo, lsArrMsg(3), "UPDATE", lsTxnDept, "", psCheckNo) Then
                Call WriteAPLog(App.EXEName, _T("取消上傳交易更新原VcarLog 失敗"), lsInvNo & "\" & lsChecknoValue & ":" & lsTxnAmt & ":" & lsTxnDept)
            End If

        Else
            lsMsg = vbCrLf & _T("帳單號碼 : ") & lsChecknoValue
            lsMsg = lsMsg & _T("找不到對應的VCARDLOG 交易資料") & vbCrLf
            lsMsg = lsMsg & _T("請與資訊單位聯繫後台沖正明細")
            frmMsg.ShowMsg(lsMsg)
            Call WriteAPLog(App.EXEName, _T("交易明細上傳找不到對應帳單"), lsChecknoValue & "\" & psCardNo & ":" & lsTxnAmt)
            Exit Function
        End If

        lbOK = True

ErrExit:
        On Error Resume Next
        Return lbOK
ErrHandle:
        Call ErrorProc("HIQbm_VoidUploadDetail")
        Resume ErrExit
        Return lbOK
    End Function

    ''' <summary>
    ''' Keeps a per-day marker in xxAPLOG showing that a void of this check has started. SET looks
    ''' for today's row, where ActionID is the date as yyyyMMdd, LogMsg is the check number and
    ''' Remark is the start text. It calls WriteAPLog only when no such row is found. UNSET rewrites
    ''' today's start rows for the check to the finished text. Other status values do nothing.
    ''' </summary>
    Public Function HIQbm_VoidFlagCheck(ByVal psCheckNo As String, ByVal psFlagStatus As String)
        On Error GoTo ErrHandle
        Dim lsOpt As String
        Dim loRs As FitsRS

        Select Case psFlagStatus
            Case "SET"
                vSQL = "SELECT * FROM xxAPLOG"
                vSQL &= " WHERE ActionID = '" & Format(Now, "yyyyMMdd") & "'"
                vSQL &= " AND LogMsg = " & QuotStr(psCheckNo)
                vSQL &= " AND Remark = '開始作廢作業'"

                loRs = goFC.Execute(vSQL)
                If Not loRs.EOF Then
                    Exit Function
                Else
                    Call WriteAPLog(App.EXEName, _T("開始作廢作業"), psCheckNo)
                End If

            Case "UNSET"
                vSQL = "UPDATE xxAPLOG set Remark = '作廢完成'"
                vSQL &= " WHERE ActionID = '" & Format(Now, "yyyyMMdd") & "'"
                vSQL &= " AND LogMsg = " & QuotStr(psCheckNo)
                vSQL &= " AND Remark = '開始作廢作業'"
                goFC.Execute(vSQL)
        End Select

ErrExit:
        On Error Resume Next
        Exit Function
ErrHandle:
        Call ErrorProc("HIQbm_VoidFlagCheck")
        Resume ErrExit
    End Function

    ''' <summary>
    ''' Last id returned by NextPointTxnID; module-level state that starts empty.
    ''' </summary>
    Private msLastPointTxnID As String = ""

    ''' <summary>
    ''' Returns the current time as yyMMddHHmmss, waiting in 50 ms steps while it equals the
    ''' previous id. Ids have one-second resolution, so a second call within the same second blocks
    ''' until the next second, giving for example 140509 and then 140510.
    ''' </summary>
    Private Function NextPointTxnID() As String
        Dim lsID As String = Format(Now, "yyMMddHHmmss")
        Do While lsID = msLastPointTxnID
            System.Threading.Thread.Sleep(50)
            lsID = Format(Now, "yyMMddHHmmss")
        Loop
        msLastPointTxnID = lsID
        Return lsID
    End Function


End Module
