' Issues a late or manual invoice for a settled bill in grid fg1 and stores it as an INVOICE
' record. cmdGenInvoice_Click reads the selected row and prompts in turn for the invoice number,
' an optional customer tax ID, the amount and, when needed, a serial number and card number. It
' then passes these to GenINVOICE, which works out the invoice type and remark and saves the
' record. Afterwards the bill's OCHECK row may be updated and its grid row refreshed. Each routine
' routes runtime errors to ErrorProc and exits.
Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    Private Sub cmdGenInvoice_Click(sender As System.Object, e As System.EventArgs) Handles cmdGenInvoice.Click
        On Error GoTo ERR1

        Dim vInvAmt, vCardNo

        Dim pvOPDate, pvCheckNo, pvCheckDate, pvBillTime

        Dim vInvNo$
        Dim vMsg$ = ""
        Dim vEqPos$ = ""
        Dim vOPDate, vCheckAmt, vSCharge, vPayType, vPOSID
        ' Rows below 1 are rejected, so a data row must be selected before anything else runs.
        If fg1.Row < 1 Then
            vMsg = _T("請先點選單號")
            DisplblMsg(lblMsg, vMsg)
            Exit Sub
        End If
        vOPDate = fg1(fg1.Row, FG1_OPDate)
        pvCheckDate = fg1(fg1.Row, FG1_CheckDate)
        pvBillTime = fg1(fg1.Row, FG1_BillTime)
        pvCheckNo = fg1(fg1.Row, FG1_CheckNo)
        vCheckAmt = fg1(fg1.Row, fg1_CheckAmt)
        vPayType = fg1(fg1.Row, fg1_PayType)
        vPOSID = fg1(fg1.Row, FG1_POSID)
        vSCharge = ValFS(fg1(fg1.Row, FG1_Service))
        vMsg = vOPDate & "/" & pvBillTime
        lblMsg.Text = vMsg
        ' An empty bill time means the bill has not been settled, so no invoice can be added for
        ' it.
        If pvBillTime = "" Then
            vMsg = _T("本帳單未結帳, 無法補發票")
            DisplblMsg(lblMsg, vMsg)
            Exit Sub
        End If

        ' From here vInvAmt holds the invoice amount. It starts from column 11, and a
        ' negative value becomes 0 so the confirmation prompt never offers one.
        vInvAmt = ValFS(vCheckAmt)
        If vInvAmt < 0 Then
            vInvAmt = 0
        End If
        vInvNo = ""
        If frmANumKey.ShowInput2(vInvNo, "請輸入發票號碼(10碼)") = True Then
            ' Together with the check below, any entered length other than 10 is rejected,
            ' including an empty entry after confirming; cancelling exits quietly.
            If Len(vInvNo) <> 10 And Len(vInvNo) > 0 Then
                vMsg = _T("發票號碼必須為10碼")
                DisplblMsg(lblMsg, vMsg)
                Exit Sub
            End If
        Else
            Exit Sub
        End If
        If Len(vInvNo) <= 0 Then
            vMsg = _T("發票號碼必須為10碼")
            DisplblMsg(lblMsg, vMsg)
            Exit Sub
        End If

        Dim vCustNo$ = ""
        ' The tax ID is optional: cancelling leaves it empty, while a non-empty entry must be
        ' exactly 8 characters.
        If frmNumKey.ShowInput(vCustNo, _T("請輸入客戶統編")) = True Then
            If Len(vCustNo) <> 8 And Len(vCustNo) > 0 Then
                vMsg = _T("客戶統編必須為8碼")
                DisplblMsg(lblMsg, vMsg)
                Exit Sub
            End If
        Else
            vCustNo = ""
        End If

        ' The prompt is prefilled with the bill amount, and cancelling aborts the whole issue.
        If frmNumKey.ShowInput(vInvAmt, _T("請確認發票金額"), vInvAmt) <> True Then
            Exit Sub
        End If

        Dim vNextInvNo = GetSetting(appName:="BK3", section:="IP", key:="NextInvNo")
        Dim vSerialNo = vPOSID
        ' A serial number is asked for only when the two-character prefix differs from the saved
        ' NextInvNo setting. The suggestion is built from the POS ID, for example "03" gives "S3"
        ' and "12" gives "2".
        If LeftFS(vNextInvNo, 2) <> LeftFS(vInvNo, 2) Then
            If Mid(vPOSID, 1, 1) = "0" Then
                vSerialNo = "S" & Mid(vPOSID, 2)
            Else
                vSerialNo = "" & Mid(vPOSID, 2)
            End If
            vMsg = _T("請確認收銀機編號(手開發票請用") & vSerialNo & ")"
            If frmANumKey.ShowInput2(vSerialNo, vMsg, vSerialNo) = False Then
            End If
        End If

        Dim vPayTypeDscp$ = ""
        GetCodeDscp("PayType", vPayType, vPayTypeDscp)
        If vPayTypeDscp = _T("信用卡") Then
            ' The prompt repeats until the number is 19 characters or shorter. Text from "="
            ' onward is cut off, so with "=" at position 17 the first 16 characters are kept.
            ' Cancelling leaves the card number empty.
            Do While True
                If frmANumKey.ShowInput2(vCardNo, _T("請輸入信用卡號")) = True Then
                    vEqPos = InStr(1, vCardNo, "=")
                    If vEqPos > 1 Then
                        vCardNo = LeftFS(vCardNo, vEqPos - 1)
                    End If
                    If Len(vCardNo) > 19 Then
                        vMsg = _T("最多輸入19碼")
                        DisplblMsg(lblMsg, vMsg)
                    Else
                        Exit Do
                    End If
                Else
                    vCardNo = ""
                    Exit Do
                End If
            Loop
        End If
        ' The service charge is rounded to a whole amount before it is stored.
        vSCharge = Math.Round(vSCharge, 0)
        ' Arguments bind by position: the bill's business date fills pvOPDate, the confirmed amount
        ' fills pvInvAmt and the customer tax ID fills pvBNo.
        GenINVOICE(vOPDate, pvCheckDate, vInvNo, pvCheckNo, vInvAmt, vCustNo, vSCharge, vCardNo, vPayType, vSerialNo)

        ' A card number is written into OCHECK.CustNo. For SOLMETIA the tax ID update below runs
        ' after it, so the tax ID wins when both are given.
        If vCardNo <> "" Then
            vSQL = "UPDATE OCHECK SET CustNo = " & QuotStr(vCardNo)
            vSQL = vSQL & " , UserID = " & QuotStr(gUserID)
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            FitsDB.goFC.Execute(vSQL, 0)
            RefreshFg1Row(pvCheckNo)
        End If

        If gvCustApp = "SOLMETIA" Then
            If vCustNo <> "" Then
                vSQL = "UPDATE OCHECK SET CustNo = " & QuotStr(vCustNo)
                vSQL = vSQL & " , UserID = " & QuotStr(gUserID)
                vSQL = vSQL & " , UpdDate = " & gGetDate
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
                FitsDB.goFC.Execute(vSQL, 0)
                RefreshFg1Row(pvCheckNo)
            End If
        End If
ERREXIT:
        On Error Resume Next
        Exit Sub
ERR1:
        ErrorProc("cmdGenInvoice_Click")
        GoTo ERREXIT
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds one INVOICE from the given values and saves it with AddNew; the invoice month comes
    ''' from the check date, not the business date.
    ''' </summary>
    Public Sub GenINVOICE(pvOPDate, pvCheckDate, pvInvNo, pvCheckNo, pvInvAmt, pvBNo, pvSCharge, _
                            ByVal pvCardNo, ByVal pvPayType, ByVal pvPOSID)
        On Error GoTo ERR1
        Dim vMsg$
        Dim vInvoice As New INVOICE
        Dim vInvAmtWithoutTax@
        Dim vPayTypeDscp$
        Dim vInvType$ = ""
        Dim vTax@ = 0
        Dim vInvDate, vSCharge
        ' A missing InvType parameter defaults to "2", and any value other than "3" is also forced
        ' to "2" with a zero service charge.
        If GetParamValue("InvType", vInvType) = False Then
            vInvType = "2"
        End If
        Select Case vInvType
            Case "3"
                ' Type 3 splits out 5% tax, for example 1050 / 1.05 = 1000, giving a tax of 50.
                ' Math.Round rounds halves to even.
                vInvAmtWithoutTax = Math.Round(pvInvAmt / 1.05, 0)
                vTax = pvInvAmt - vInvAmtWithoutTax
                vSCharge = pvSCharge
            Case Else
                vInvType = "2"
                vSCharge = 0
        End Select
        vInvoice.OPDate = pvOPDate
        vInvoice.InvNo = pvInvNo
        vInvoice.InvDate = pvCheckDate
        vInvDate = pvCheckDate
        vInvoice.InvMonth = FormatFS(vInvDate, "YYYYMM")
        vInvoice.StoreID = gStoreID
        vInvoice.UserID = gUserID
        ' An empty POS ID falls back to this station's gPOSID.
        If pvPOSID <> "" Then
            vInvoice.POSID = pvPOSID
        Else
            vInvoice.POSID = gPOSID
        End If
        vInvoice.BNo = pvBNo
        vInvoice.InvType = vInvType
        vInvoice.CheckNo = pvCheckNo
        vInvoice.SCharge = vSCharge
        vInvoice.InvAmt = pvInvAmt
        vPayTypeDscp = ""
        ' The remark is a fixed cash label when there is no pay type, otherwise "C/N:" plus the
        ' card number, or the pay type description when there is no card.
        If pvPayType = "" Then
            vInvoice.Remark = "現收"
        Else
            GetCodeDscp("PayType", pvPayType, vPayTypeDscp)
            If pvCardNo = "" Then
                vInvoice.Remark = vPayTypeDscp
            Else
                vInvoice.Remark = "C/N:" & pvCardNo
            End If
        End If
        ' A failed save only shows a message with the invoice number, while exceptions go to ERR1.
        If vInvoice.AddNew(FitsDB.goFC) = False Then
            vMsg = "發票檔無法存入, 發票號碼: " & vInvoice.InvNo
            MsgBox(vMsg, MsgBoxStyle.Information)
        End If
ERREXIT:
        On Error Resume Next
        Exit Sub
ERR1:
        ErrorProc("GenINVOICE")
        GoTo ERREXIT
        Resume Next
    End Sub
End Class
