' Looks up a loyalty member by mobile number and sends sales, cancellation and gift-void
' transactions to the TAOD service through bmCTK.ProcCTK. Each call fills a new UDT_CTK with
' TKAPID "TAOD", a TxnType and a comma-joined TKNo payload, then reads a comma-separated RMSG
' reply. VIPToken_TAOD reuses the VIPQUERY reply to pull the member token and user id.
' AddNewTransaction, CancelTransaction and RefundGift each fetch that pair first and stop if it
' fails. Service errors go to frmMsg, and runtime errors go to ErrorProc, with the function still
' returning False.
Option Explicit On
Imports System.Math
Module bmTAOD
    '檢核會員狀態
    Public Function VIPQuery_TAOD(psMobile As String) As Boolean
    On Error GoTo L1
        Dim msg As String
        Dim rstr As String()
        Dim uCTK As bmCTK.UDT_CTK
        VIPQuery_TAOD = False

        uCTK = New bmCTK.UDT_CTK
        uCTK.TKAPID = "TAOD"
        uCTK.TxnType = "VIPQUERY"
        uCTK.TKNo = psMobile '電話號碼

        ' When ProcCTK returns False, uCTK.ErrorMsg holds the text shown to the user and the result
        ' stays False.
        If bmCTK.ProcCTK(uCTK, False) = False Then
            msg = uCTK.ErrorMsg
            frmMsg.ShowMsg(msg, "", False)
        Else
            ' Fields are positional, so a comma inside any field value would shift every later
            ' index.
            rstr = Split(uCTK.RMSG, ",")
            Dim gender As String = rstr(3)
            ' Field 3 picks the title suffix: "0" and "1" add one, and any other value shows the
            ' name alone. For example, a reply "t,u,Name,1,..." shows Name(先生).
            Select Case gender
                Case "0"
                    msg = msg & "會員姓名: " & rstr(2) & "(小姐)" & vbCrLf
                Case "1"
                    msg = msg & "會員姓名: " & rstr(2) & "(先生)" & vbCrLf
                Case Else
                    msg = msg & "會員姓名: " & rstr(2) & vbCrLf
            End Select
            msg = msg & "會員電話: " & rstr(4) & vbCrLf
            msg = msg & "會員生日: " & rstr(5) & "(" & rstr(6) & "歲)" & vbCrLf
            msg = msg & "入會日期: " & FormatFS(CVDate(rstr(7)), "yyyy/MM/dd") & "(" & rstr(8) & "個月)" & vbCrLf
            msg = msg & "上次來店: " & FormatFS(CVDate(rstr(9)), "yyyy/MM/dd") & vbCrLf
            msg = msg & "消費次數: " & rstr(10) & "次，累積:" & rstr(11) & "元" & vbCrLf
            msg = msg & "會員等級: " & rstr(12) & vbCrLf
            msg = msg & "會員點數: " & rstr(13) & vbCrLf
            msg = msg & "即將到期: " & rstr(14) & "點(剩餘" & rstr(15) & "天)" & vbCrLf
            msg = msg & "優惠禮券: " & rstr(16) & "張" & vbCrLf
            msg = msg & "會員標籤: " & rstr(17) & vbCrLf
            frmMsg.ShowMsg(msg, "", False)
            VIPQuery_TAOD = True
        End If

L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("bmTAOD_VIPQuery_TAOD")
        Resume L0
    End Function

    '取得會員Token
    Public Function VIPToken_TAOD(ByVal psMobile As String, ByRef psToken As String, ByRef psUserID As String) As Boolean
    On Error GoTo L1
        Dim msg As String
        Dim rstr As String()
        Dim uCTK As bmCTK.UDT_CTK
        Dim vToken As String
        Dim vUserID As String
        VIPToken_TAOD = False

        uCTK = New bmCTK.UDT_CTK
        uCTK.TKAPID = "TAOD"
        uCTK.TxnType = "VIPQUERY"
        uCTK.TKNo = psMobile '電話號碼

        If bmCTK.ProcCTK(uCTK, False) = False Then
            msg = uCTK.ErrorMsg
            frmMsg.ShowMsg(msg, "", False)
        Else
            rstr = Split(uCTK.RMSG, ",")
            vToken = rstr(0)
            vUserID = rstr(1)
            ' A reply that succeeds but has a blank token or user id counts as a failure, because
            ' later requests would carry empty identity fields.
            If vToken = "" Or vUserID = "" Then
                msg = "會員資料錯誤"
                frmMsg.ShowMsg(msg, "", False)
            Else
                psToken = vToken
                psUserID = vUserID
                VIPToken_TAOD = True
            End If
        End If

L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("bmTAOD_VIPToken_TAOD")
        Resume Next
    End Function

    '消費增加TAOD點 '銷貨時，累加消費的點數。
    Public Function AddNewTransaction(ByVal psMobile As String, ByVal pdCheckAmt As Decimal, ByVal psCheckNo As String) As Boolean
    On Error GoTo L1
        Dim rstr As String()
        Dim msg As String
        Dim vRCode As String
        Dim vMessage As String
        Dim vCard As VCardLog
        Dim uCTK As bmCTK.UDT_CTK
        AddNewTransaction = False
        Dim vToken As String
        Dim vUserID As String
        uCTK = New bmCTK.UDT_CTK
        If VIPToken_TAOD(psMobile, vToken, vUserID) = False Then Exit Function
        '{TAOD_token},{TUser_id},{消費金額},{交易序號(POS單號)}
        uCTK.TKAPID = "TAOD"
        uCTK.TxnType = "UPLOADTX" '銷貨後上傳

        ' Payload order must be token, user id, amount, check number. For example, amount 150.5 on
        ' check A001 becomes "tok,uid,150.5,A001".
        uCTK.TKNo = vToken & "," & vUserID & "," & pdCheckAmt & "," & psCheckNo
        If bmCTK.ProcCTK(uCTK, False) = False Then
            msg = uCTK.ErrorMsg
            frmMsg.ShowMsg(msg, "", False)
        Else
            ' Reply field 0 is a message and field 1 a return code. Both are kept only in the log
            ' remark and do not affect the result.
            rstr = Split(uCTK.RMSG, ",")
            vMessage = rstr(0)
            vRCode = rstr(1)

            '寫入TAOD LOG
            vCard = New VCardLog
            vCard.TxnType = "消費累點"
            vCard.Remark = "TAOD:" & vMessage & "," & vRCode
            vCard.CardNo = psMobile
            vCard.POSID = gPOSID
            vCard.TxnAmt = pdCheckAmt
            vCard.RefCheckNo = psCheckNo
            vCard.TxnDate = gOPDate
            vCard.TxnDept = gStoreID
            vCard.UserID = gUserID
            ' A failed local log write is recorded in the text log only. The function still
            ' returns True because the remote upload already succeeded.
            If vCard.AddNew(FitsDB.goFC) = False Then
                msg = gPOSID & "_會員消費累點寫入VCardLog失敗"
                WriteLog(msg)
            End If
            AddNewTransaction = True
        End If

L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("bmTAOD_AddNewTransaction")
        Resume Next
    End Function

    '取消點數
    '執行後原本屬於會員的交易，會變成被取消的黑名單(會員再也查不到這筆交易)
    Public Function CancelTransaction(ByVal psMobile As String, ByVal psTxnID As String, ByVal psTxnCode As String) As Boolean
    On Error GoTo L1
        Dim uCTK As bmCTK.UDT_CTK
        Dim msg As String
        CancelTransaction = False
        Dim vToken As String
        Dim vUserID As String

        uCTK = New bmCTK.UDT_CTK
        vToken = ""
        vUserID = ""
        If VIPToken_TAOD(psMobile, vToken, vUserID) = False Then Exit Function
        ' Lets pending UI messages run and spaces the token request and the cancel request by 0.2
        ' seconds.
        DoEvents()
        Pause(0.2)
        '{TAOD_token},{TUser_id},{Removed_Txn},{Removed_Txn_code}
        '會員與消費交易的確認是透過交易序號與交易條碼符合。
        uCTK.TKAPID = "TAOD"
        uCTK.TxnType = "CANCELTX" '取消交易

        uCTK.TKNo = vToken & "," & vUserID & "," & psTxnID & "," & psTxnCode
        If bmCTK.ProcCTK(uCTK, False) = False Then
            msg = uCTK.ErrorMsg
            frmMsg.ShowMsg(msg, "", False)
        Else
            CancelTransaction = True
        End If

L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("bmTAOD_CancelTransaction")
        Resume Next
    End Function

    '退貨加點
    Public Function RefundGift(ByVal psMobile As String, ByVal psGiftID As String) As Boolean
    On Error GoTo L1
        Dim uCTK As bmCTK.UDT_CTK
        Dim msg As String
        RefundGift = False
        Dim vToken As String
        Dim vUserID As String

        uCTK = New bmCTK.UDT_CTK
        vToken = ""
        vUserID = ""
        If VIPToken_TAOD(psMobile, vToken, vUserID) = False Then Exit Function
        DoEvents()
        Pause(0.2)
        '{TAOD_token},{TUser_id},{GiftID}
        uCTK.TKAPID = "TAOD"
        uCTK.TxnType = "VOIDGIFT"

        ' Payload has three fields only: token, user id, gift id.
        uCTK.TKNo = vToken & "," & vUserID & "," & psGiftID
        If bmCTK.ProcCTK(uCTK, False) = False Then
            msg = uCTK.ErrorMsg
            frmMsg.ShowMsg(msg, "", False)
        Else
            RefundGift = True
        End If

L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("bmTAOD_RefundGift")
        Resume Next
    End Function



End Module
