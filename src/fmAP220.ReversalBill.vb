' Builds reversal bills and sets this form's button rights. genVoidTXN gets a table sequence from
' GetTblSeq and reads the original OCheck row. It then writes a negated copy of that bill, an
' OrderH header and negated copies of every OrderI line, and deletes what it wrote if a later step
' fails. genVoidTXN_DRADAVEX writes one zero-amount OCheck row. ChkGrpRightCode enables or
' disables buttons from XXCODE rows. All three share the form-level vSQL buffer, the goFC
' connection and the global user, POS, store and operating-date values.
Imports System.Math
Imports C1.Win.C1FlexGrid
Imports C1.Win.C1FlexGrid.Classic

Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared, so one value is kept for every fmAP220 instance; it starts as an empty string.
    ''' </summary>
    Private Shared _LastDate As String = ""

    ''' <summary>
    ''' Writes one OCheck row numbered psCheckNo plus "R", stamped with the current user, POS,
    ''' store, operating date and HH:mm time, with every amount and count set to zero. It returns
    ''' True only when AddNew succeeds; a runtime error goes to ErrorProc, tagged with the POS ID,
    ''' and the result stays False.
    ''' </summary>
    Private Function genVoidTXN_DRADAVEX(ByVal psCheckNo As String) As Boolean
        On Error GoTo EH

        Dim lcZero As Decimal = 0, lcTotCheck As Decimal = 0
        genVoidTXN_DRADAVEX = False
        Dim lsNow As String = Format(Now(), "HH:mm")
        Dim lsMsg As String
        Dim loOrderH As New ORDERH, loOrderI As New ORDERI, loCheck As New OCHECK

        ' For example, psCheckNo "A001" gives check number "A001R".
        loCheck.CheckNo = psCheckNo & "R"
        loCheck.BillTime = lsNow
        loCheck.UserID = gUserID
        loCheck.POSID = gPOSID
        loCheck.StoreID = gStoreID
        loCheck.CheckDate = gOPDate
        ' lcTotCheck is never changed from 0, so OrderAmt is zero like the other amounts.
        loCheck.OrderAmt = lcTotCheck
        loCheck.CheckAmt = lcZero
        loCheck.CashAmt = lcZero
        loCheck.PayType = ""
        loCheck.PayAmt1 = 0
        loCheck.PayAmt2 = 0
        loCheck.PayAmt3 = 0
        loCheck.PayAmt4 = 0
        loCheck.CustTotal = 0
        loCheck.CustCount01 = 0
        loCheck.CustCount02 = 0
        loCheck.CustCount03 = 0
        loCheck.CustCount04 = 0
        loCheck.DelMark = ""
        If loCheck.AddNew(goFC) = False Then
            lsMsg = _T("genVoidTXN_HIQ寫入結帳檔錯誤!", "")
        Else
            genVoidTXN_DRADAVEX = True
        End If

ExitProc:
        On Error Resume Next
        Exit Function

EH:
        ErrorProc(gPOSID & "_genVoidTXN_DRADAVEX")
        GoTo ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Reverses bill psCheckNo by writing negated OCheck, OrderH and OrderI rows, and returns the
    ''' new check number through psDiscCheckno. Steps run in order (sequence, original lookup,
    ''' check, header, lines) because each later row copies keys from the earlier one.
    ''' </summary>
    Private Function genVoidTXN(ByVal psCheckNo As String, _
                                ByRef psDiscCheckno As String, _
                                Optional ByVal pbLastMonth As Boolean = False) As Boolean
        On Error GoTo EH

        genVoidTXN = False
        Dim liTblSeq As Integer = 0
        Dim loRs As FitsRS
        Dim lsBillTime As String, lsMsg As String
        Dim lsNowTime As String = Format(Now(), "HH:mm:ss")
        ' Sequence numbers come from area "99" with table "98"; pbLastMonth switches to table "99"
        ' and the other name, so the two cases get separate sequences and labels.
        Dim lsAreaNo As String = "99", lsTblNo As String = "98", lsName As String = "作廢"
        If pbLastMonth Then
            lsTblNo = "99" : lsName = "折讓"
        End If
        Dim loCheck As OCHECK, loOrderH As ORDERH, loOrderI As ORDERI
        Dim lbCheckAdded As Boolean = False

        '取號
        If GetTblSeq(gvNoByDate, lsAreaNo, lsTblNo, lsName, liTblSeq) = False Then
            ' Nothing has been written yet, so returning False here needs no cleanup.
            lsMsg = _T("取號錯誤", "") & ":" & lsAreaNo & "/" & lsTblNo & "/" & lsName
            Call WriteAPLog(App.EXEName, "genVoidTXN", lsMsg, Nothing)
            frmMsg.ShowMsg(lsMsg, "", False)
            Exit Function
        End If

        ' The order key is name, dash, sequence; sequence 12 gives name & "-12". ExitProc reuses
        ' it to find the lines to delete.
        Dim lsOrderPID As String = lsName & "-" & liTblSeq

        '抓取原單資料
        vSQL = "Select * From OCheck Where CheckNo = " & QuotStr(psCheckNo, False)
        loRs = goFC.Execute(vSQL, 0)
        ' An unknown check number stops here before any row is written.
        If loRs.EOF Then
            lsMsg = _T("查不到帳單資料", "")
            frmMsg.ShowMsg(lsMsg, "", False)
            Exit Function
        End If
        lsBillTime = Format(Now(), "HH:mm")

        loOrderH = New ORDERH
        loOrderI = New ORDERI

        loCheck = New OCHECK
        ' The new number is "V" plus the original ("A001" becomes "VA001"), and each money field
        ' is negated. An OrderAmt of 350 becomes -350, so the original and the reversal sum to
        ' zero; customer counts are zeroed instead.
        loCheck.CheckNo = "V" & psCheckNo
        loCheck.BillTime = lsBillTime
        loCheck.UserID = gUserID
        loCheck.POSID = gPOSID
        loCheck.StoreID = gStoreID
        loCheck.CheckDate = gOPDate
        loCheck.CustNo = loRs("CustNo")
        loCheck.ServID = loRs("ServID")
        loCheck.OrderAmt = ValFS(loRs("OrderAmt")) * -1
        loCheck.Discount = ValFS(loRs("Discount")) * -1
        loCheck.Service = ValFS(loRs("Service")) * -1
        loCheck.Tax = ValFS(loRs("Tax")) * -1
        loCheck.DeductAmt = ValFS(loRs("DeductAmt")) * -1
        loCheck.CheckAmt = ValFS(loRs("CheckAmt")) * -1
        loCheck.CashAmt = ValFS(loRs("CashAmt")) * -1
        loCheck.PayType = loRs("PayType") & ""
        loCheck.PayAmt1 = ValFS(loRs("PayAmt1")) * -1
        loCheck.PayAmt2 = ValFS(loRs("PayAmt2")) * -1
        loCheck.PayAmt3 = ValFS(loRs("PayAmt3")) * -1
        loCheck.PayAmt4 = ValFS(loRs("PayAmt4")) * -1
        loCheck.CustTotal = 0
        loCheck.CustCount01 = 0
        loCheck.CustCount02 = 0
        loCheck.CustCount03 = 0
        loCheck.CustCount04 = 0
        loCheck.DelMark = ""
        ' Each later step runs only after the previous row is added. When a later step fails,
        ' the rows already written for the reversal bill are removed on exit.
        If loCheck.AddNew(goFC) = False Then
            lsMsg = _T("genVoidTXN寫入結帳檔錯誤!", "") & psCheckNo
            Call WriteLog(lsMsg)
            GoTo ExitProc
        End If
        ' From here on a failure must undo the check row, so ExitProc tests this flag.
        lbCheckAdded = True

        ' 點單主檔.
        loOrderH.OrderPID = lsOrderPID
        loOrderH.TblSeq = liTblSeq
        loOrderH.OrderDate = loCheck.CheckDate
        ' AreaNo and TblNo are stored as numbers, so "99" and "98" become 99 and 98.
        loOrderH.AreaNo = CInt(lsAreaNo)
        loOrderH.TblNo = CInt(lsTblNo)
        loOrderH.TblName = lsName
        loOrderH.OrderAmt = loCheck.OrderAmt
        loOrderH.CustTotal = 0
        loOrderH.CustCount01 = 0
        loOrderH.CustCount02 = 0
        loOrderH.CustCount03 = 0
        loOrderH.CustCount04 = 0
        loOrderH.CheckNo = loCheck.CheckNo
        loOrderH.BillTime = loCheck.BillTime
        loOrderH.ServID = loCheck.ServID
        loOrderH.UserID = gUserID
        loOrderH.POSID = gPOSID
        loOrderH.StoreID = gStoreID
        loOrderH.Remark = _T("作廢沖銷", "")
        If loOrderH.AddNew(goFC) = False Then
            lsMsg = _T("genVoidTXN寫入點單主檔錯誤!", "") & psCheckNo
            Call WriteLog(lsMsg)
            GoTo ExitProc
        End If

        ' 複製明細.
        loOrderI.OrderPID = loOrderH.OrderPID
        ' One ORDERI object is reused for every copied line. The fields set here are shared by all
        ' lines. The loop overwrites the per-line fields on each pass, and RefCheckNo ties the
        ' copies to the new "V" check number.
        loOrderI.TblName = loOrderH.TblName
        loOrderI.TblSeq = loOrderH.TblSeq
        loOrderI.OrderDate = loOrderH.OrderDate
        loOrderI.OrderTime = lsNowTime
        loOrderI.POSID = gPOSID
        loOrderI.OrderUserID = gUserID
        loOrderI.RefCheckNo = loOrderH.CheckNo
        vSQL = "select * from OrderI where RefCheckNo = " & QuotStr(psCheckNo, False)
        ' Ordering by rno writes the copies in the same order as the original lines.
        vSQL = vSQL & " order by rno "
        loRs = goFC.Execute(vSQL, 0)
        Do While loRs.EOF = False
            loOrderI.TypeNo = CInt(loRs("TypeNo") & "")
            loOrderI.ListNo = CLng(loRs("ListNo"))
            loOrderI.ItemName = loRs("ItemName") & ""
            loOrderI.ItemType = loRs("ItemType") & ""
            ' A null Price becomes "" and CDec raises on it, which sends control to EH and then to
            ' the cleanup in ExitProc.
            loOrderI.Price = CDec(loRs("Price") & "")
            ' Qty and Amt are negated while Price is kept. Qty 2 and Amt 100 at Price 50 become -2
            ' and -100 at 50.
            loOrderI.Qty = ValFS(loRs("Qty") & "") * -1
            loOrderI.Amt = ValFS(loRs("Amt") & "") * -1
            loOrderI.PriceType = loRs("PriceType") & ""
            loOrderI.PriceCap = loRs("PriceCap") & ""
            loOrderI.ItemCode = loRs("ItemCode") & ""
            loOrderI.KPort = _T("沖銷", "")
            loOrderI.RefKPType = loRs("RefKPType") & ""
            loOrderI.Remark = loRs("Remark") & ""
            loOrderI.DelMark = ""
            loOrderI.ServType = ""
            If loOrderI.AddNew(goFC) = False Then
                lsMsg = _T("genVoidTXN新增點單明細失敗!", "") & psCheckNo
                Call WriteLog(lsMsg)
                GoTo ExitProc
            End If
            loRs.MoveNext()
        Loop

        ' The caller's check number is set only after every line has been copied.
        psDiscCheckno = loCheck.CheckNo

        genVoidTXN = True

ExitProc:
        On Error Resume Next
        ' Runs on any failure after the check row exists. Lines are matched by the new check
        ' number and order key, and the header and check by their RNo. Resume Next lets each
        ' delete run even if an earlier one fails.
        If genVoidTXN = False And lbCheckAdded Then
            vSQL = "Delete From OrderI Where RefCheckNo = " & QuotStr(loCheck.CheckNo, False)
            vSQL = vSQL & " And OrderPID = " & QuotStr(lsOrderPID, False)
            goFC.Execute(vSQL, 0)
            vSQL = "Delete From OrderH Where RNo = " & loOrderH.RNo
            goFC.Execute(vSQL, 0)
            vSQL = "Delete From OCheck Where RNo = " & loCheck.RNo
            goFC.Execute(vSQL, 0)
        End If
        Exit Function

EH:
        ' After logging, ExitProc sees genVoidTXN still False and removes any rows already
        ' written.
        ErrorProc(gPOSID & "_genVoidTXN")
        GoTo ExitProc
        Resume Next
    End Function


    ''' <summary>
    ''' Reads XXCODE rows for the user's group and for 'ALL'. Dscp "v"/"V" enables the button named
    ''' by Code, "x"/"X" disables it, and any other Dscp skips the row. With no rows, every button
    ''' keeps its current state. Rows apply in the order returned, so with no ORDER BY a later row
    ''' for the same code overrides an earlier one.
    ''' </summary>
    Private Sub ChkGrpRightCode()
        On Error GoTo EH
        Dim lbRight As Boolean
        Dim loRs As FitsRS
        Dim ldsc, lcod As Object

        vSQL = "Select * From XXCODE Where CodeType = " & QuotStr(gGrpID, False)
        vSQL = vSQL & " Or CodeType = 'ALL' "

        loRs = goFC.Execute(vSQL, 0)
        If loRs.EOF Then Exit Sub
        Do While Not loRs.EOF
            lcod = loRs("Code") & ""
            ldsc = loRs("Dscp") & ""
            Select Case ldsc
                Case "v", "V"
                    lbRight = True
                Case "x", "X"
                    lbRight = False
                Case Else
                    GoTo nextL
            End Select
            ' Codes pass through _T like the labels they are compared with; a code matching none
            ' of the cases changes nothing.
            Select Case lcod
                Case _T("AP220帳單作廢", "")
                    cmdDelete.Enabled = lbRight
                Case _T("發票作廢", "")
                    cmdUpdate.Enabled = lbRight
                Case _T("設定作廢記號", "")
                    cmdInvDelMark.Enabled = lbRight
                Case _T("作廢重開", "")
                    cmdReDoTxn.Enabled = lbRight
                Case _T("修改付款方式", "")
                    cmdUpdPayType.Enabled = lbRight
                Case _T("帳單復原", "")
                    cmdCheckUnVoid.Enabled = lbRight
                Case _T("補發票記錄", "")
                    cmdGenInvoice.Enabled = lbRight
                Case _T("補印發票", "")
                    cmdRePrintInv.Enabled = lbRight
                Case _T("修改營業日", "")
                    cmdUpdateOPDate.Enabled = lbRight
                Case _T("重轉DD檔", "")
                    cmdGenDDfile.Enabled = lbRight
                Case _T("重產電發檔案", "")
                    cmdReGenInvFile.Enabled = lbRight
            End Select
nextL:
            loRs.MoveNext()
        Loop

ExitProc:
        On Error Resume Next
        Exit Sub

EH:
        ErrorProc("fmAP220_ChkGrpRightCode")
        GoTo ExitProc
        Resume Next
    End Sub

End Class
