' Lets the user choose how a check is paid and records the choice on the check and its invoices.
' ShowForm is the entry point: it resets the amounts, shows a pick list of payment types and, for
' split payment, opens this form as a dialog. In the dialog each button handler asks for an amount
' and stores it in a label's Tag, which holds the number, while Text holds the formatted display.
' SetCheckPayAmt reads those Tags into an OCHECK record and checks that they add up to the check
' amount. ShowForm then writes the type and amounts to OCHECK, adds optional credit-card data, and
' updates the matching INVOICE rows.
Option Strict Off
Option Explicit On

Public Class fmPayType
  ''' <summary>
  ''' Set by cmdOK_Click when the split amounts are valid and read by ShowForm after ShowDialog
  ''' returns; cmdExit leaves it False, so closing the dialog counts as cancel.
  ''' </summary>
  Dim mbOK As Boolean
  Dim msCheckNo As String = ""
  ''' <summary>
  ''' Returns True only after both updates have run; cancelling the pick list, cancelling the
  ''' dialog, a failed amount check, a card number that is too long, or any runtime error all return
  ''' False.
  ''' </summary>
  Public Function ShowForm(ByVal psCheckNo As String, pdCheckAmt As Decimal) As Boolean
    On Error GoTo Err_Renamed

    Dim loItem As frmCombo
    Dim lsPayType As String, lsPayDscp As String
    Dim lsSQL As String, loRs As FitsRS
    Dim lsErrMsg As String, loRec As OCHECK
    Dim lsNoInvCardType As String
    Dim lvServId As Object


    ShowForm = False
    mbOK = False

    ' The form is hidden rather than closed, so these resets stop amounts from an earlier dialog
    ' on the same instance from being counted again by SetCheckPayAmt.
    lblCashAmt.Tag = 0
    lblCashAmt.Text = ""

    lblPayAmt1.Tag = 0
    lblPayAmt1.Text = ""

    lblPayAmt2.Tag = 0
    lblPayAmt2.Text = ""

    lblPayAmt3.Tag = 0
    lblPayAmt3.Text = ""

    lblPayAmt4.Tag = 0
    lblPayAmt4.Text = ""

    lblPayAmt5.Tag = 0
    lblPayAmt5.Text = ""

    lblPayAmt6.Tag = 0
    lblPayAmt6.Text = ""

    lblPayAmt7.Tag = 0
    lblPayAmt7.Text = ""

    lblPayAmt8.Tag = 0
    lblPayAmt8.Text = ""

    ' The Tag keeps the raw Decimal that the handlers and SetCheckPayAmt compare against, so it
    ' must be set before the dialog can open.
    lblCheckAmt.Tag = pdCheckAmt
    lblCheckAmt.Text = FormatFS(pdCheckAmt, gAmtFmt)

    msCheckNo = psCheckNo

    lsSQL = "Select Code, Dscp From xxCode where codetype = 'PayType' "
    lsSQL = lsSQL & " Order By Code "

    ' Two fixed rows come before the database codes: an empty code for cash and "X" for split
    ' payment, which ShowForm handles in its own branch.
    loItem = New frmCombo
    loItem.fgCode.AddItem(_T("", "") & vbTab & _T("現金", ""))
    loItem.fgCode.AddItem(_T("X", "") & vbTab & _T("複式付款", ""))

    loRs = goFC.Execute(lsSQL, 0)
    Do While loRs.EOF = False
      loItem.fgCode.AddItem(loRs("Code") & vbTab & loRs("Dscp"))
      loRs.MoveNext()
    Loop

    ' A cancelled pick leaves the result False and writes nothing to the database.
    If loItem.PickList(lsPayType, lsPayDscp, "", "") = False Then
      Exit Function
    End If

    ' The amounts start at zero so that only the chosen slot gets the full check amount in the
    ' single-type branch.
    loRec = New OCHECK
    loRec.CheckNo = msCheckNo
    loRec.CashAmt = 0
    loRec.PayAmt1 = 0
    loRec.PayAmt2 = 0
    loRec.PayAmt3 = 0
    loRec.PayAmt4 = 0
    If lsPayType = "X" Then
      ' This call blocks until cmdOK or cmdExit hides the form, and mbOK then tells which one was
      ' used.
      Me.ShowDialog()
      If mbOK = False Then
        GoTo NormalExit
      End If


      ' SetCheckPayAmt runs again here to fill this record, because cmdOK_Click only checked the
      ' amounts using its own record.
      If SetCheckPayAmt(loRec) = False Then
        lsErrMsg = _T("輸入付款金額錯誤", "")
        frmMsg.ShowMsg(lsErrMsg, "", False)
        mbOK = False
        GoTo NormalExit
      End If

    Else
      loRec.PayType = lsPayType
      ' A code other than empty or 1 to 4 still sets PayType, but all amounts stay zero.
      Select Case lsPayType
        Case "" : loRec.CashAmt = pdCheckAmt
        Case "1" : loRec.PayAmt1 = pdCheckAmt
        Case "2" : loRec.PayAmt2 = pdCheckAmt
        Case "3" : loRec.PayAmt3 = pdCheckAmt
        Case "4" : loRec.PayAmt4 = pdCheckAmt
      End Select
    End If

    ' lvServId ends up holding either the card number typed here or the card-type code picked
    ' below, and it is written to ServID, Remark and CardType.
    lvServId = ""
    '依ServId設定傳送資料
    If lsPayDscp = "信用卡" Then
      If gvInputCardNo = "Y" Then
        If frmANumKey.ShowInput2(lvServId, "請輸入信用卡號", "") = True Then
          ' Only the text before an "=" is kept, for example "1234=5678" becomes "1234"; an "=" in
          ' the first position gives 1, which fails the > 1 test, so the input is kept as it is.
          If InStr(1, lvServId, "=") > 1 Then
            lvServId = LeftFS(lvServId, InStr(1, lvServId, "=") - 1)
          End If
          If Len(lvServId) > 19 Then
            lsErrMsg = _T("最多輸入19碼", "")
            frmMsg.ShowMsg(lsErrMsg, "", False)
            mbOK = False
            GoTo NormalExit
          End If
        End If
      End If
      ' When card types are turned on, picking a code overwrites any card number entered above; an
      ' empty CardType table only shows a message and carries on with the current value.
      If gvInputCardType = "Y" Then
        vSQL = "Select Code From xxCODE "
        vSQL = vSQL & " WHERE CodeType = 'CardType' Order BY Code "
        loRs = goFC.Execute(vSQL, 0)
        If loRs.EOF Then
          lsErrMsg = _T("卡別代碼未建檔", "")
          frmMsg.ShowMsg(lsErrMsg, "", False)
        Else
          frmCombo.PickRST(loRs, lvServId, "", "", "")
        End If
      End If
    End If

    vSQL = "UPDATE OCHECK SET PayType = " & QuotStr(loRec.PayType, False)
    vSQL = vSQL & " , CashAmt = " & ValFS(CStr(loRec.CashAmt))
    vSQL = vSQL & " , PayAmt1 = " & ValFS(CStr(loRec.PayAmt1))
    vSQL = vSQL & " , PayAmt2 = " & ValFS(CStr(loRec.PayAmt2))
    vSQL = vSQL & " , PayAmt3 = " & ValFS(CStr(loRec.PayAmt3))
    vSQL = vSQL & " , PayAmt4 = " & ValFS(CStr(loRec.PayAmt4))
    vSQL = vSQL & " , UserID = " & QuotStr(gUserID, False)
    vSQL = vSQL & " , UpdDate = " & gGetDate

    ' If the parameter cannot be read, it counts as not set; otherwise UCase makes "y" and "Y"
    ' match the same way.
    If goFC.GetParamValue("NoInvCardType", lsNoInvCardType) = False Then
      lsNoInvCardType = ""
    Else
      lsNoInvCardType = UCase(lsNoInvCardType)
    End If

    ' ServID is written only when this parameter is "Y", so the card number or type may otherwise
    ' never reach OCHECK.
    If lsNoInvCardType = "Y" Then
      vSQL = vSQL & " , ServID = " & QuotStr(lvServId, False)
    End If

    vSQL = vSQL & " WHERE CheckNo = " & QuotStr(loRec.CheckNo, False)

    goFC.Execute(vSQL, 0)
    vSQL = "UPDATE INVOICE "
    ' This compares against the translated credit-card description, while the earlier check at 105
    ' uses the literal text; both depend on the description stored for that pay type.
    If lsPayDscp = _T("信用卡", "") Then
      If gvInputCardType = "Y" Then
        ' With card types on, the remark gets a "C/T:" prefix and the card code also goes into
        ' CardType; otherwise the remark gets a "C/N:" prefix and the card number.
        vSQL = vSQL & " SET Remark = " & QuotStr("C/T:" & lvServId, False)
        vSQL = vSQL & "  , CardType = " & QuotStr(lvServId, False)
      Else
        vSQL = vSQL & " SET Remark = " & QuotStr("C/N:" & lvServId, False)
      End If
    Else
      vSQL = vSQL & " SET Remark = " & QuotStr(lsPayDscp, False)
      ' For a non-card payment, CardType is cleared so that an earlier card choice does not stay
      ' on the invoice.
      If gvInputCardType = "Y" Then
        vSQL = vSQL & "  , CardType = '' "
      End If
    End If
    vSQL = vSQL & " , UpdDate = " & gGetDate

    vSQL = vSQL & " WHERE CheckNo = " & QuotStr(loRec.CheckNo, False)
    ' Invoice rows marked X in DelMark are skipped.
    vSQL = vSQL & "   AND DelMark <> 'X' "
    goFC.Execute(vSQL, vRecAffected)

    ' Reached only after both UPDATE statements have run; any error jumps to Err_Renamed and
    ' returns False.
    mbOK = True
NormalExit:
    On Error Resume Next
    ShowForm = mbOK
    Exit Function
Err_Renamed:
    Call ErrorProc("ShowForm")
    mbOK = False
    Resume NormalExit
  End Function
  ''' <summary>
  ''' Copies the amounts from the label Tags into the record, works out PayType, and returns True
  ''' only if the total equals the check amount exactly. Example: check 1000, cash 300, slot 1 700
  ''' gives two non-zero slots, so PayType is "X", and the sum is 1000, so the result is True.
  ''' </summary>
  Private Function SetCheckPayAmt(ByVal puRec As OCHECK) As Boolean
    On Error GoTo Err_Renamed

    Const cProc As String = "SetCheckPayAmt"

    Dim ldPayAmt As Decimal, liCnt As Integer
    SetCheckPayAmt = False
    puRec.CheckAmt = lblCheckAmt.Tag
    puRec.CashAmt = lblCashAmt.Tag
    puRec.PayAmt1 = lblPayAmt1.Tag
    puRec.PayAmt2 = lblPayAmt2.Tag
    puRec.PayAmt3 = lblPayAmt3.Tag
    puRec.PayAmt4 = lblPayAmt4.Tag
    liCnt = 0
    ldPayAmt = New Decimal
    ldPayAmt = puRec.CashAmt
    ' A single non-zero slot among cash and 1 to 4 sets PayType to that slot's code; because the
    ' checks run in order, the last non-zero slot wins until the count test below.
    If puRec.CashAmt <> 0 Then
      liCnt = liCnt + 1
      puRec.PayType = ""
    End If

    If puRec.PayAmt1 <> 0 Then
      ldPayAmt = ldPayAmt + puRec.PayAmt1
      liCnt = liCnt + 1
      puRec.PayType = "1"
    End If
    If puRec.PayAmt2 <> 0 Then
      ldPayAmt = ldPayAmt + puRec.PayAmt2
      liCnt = liCnt + 1
      puRec.PayType = "2"
    End If
    If puRec.PayAmt3 <> 0 Then
      ldPayAmt = ldPayAmt + puRec.PayAmt3
      liCnt = liCnt + 1
      puRec.PayType = "3"
    End If
    If puRec.PayAmt4 <> 0 Then
      ldPayAmt = ldPayAmt + puRec.PayAmt4
      liCnt = liCnt + 1
      puRec.PayType = "4"
    End If

    ' Two or more non-zero amounts among cash and slots 1 to 4 mean a split payment.
    If liCnt > 1 Then
      puRec.PayType = "X"
    End If
    ' Slots 5 to 8 are checked after the split decision, so any non-zero one overrides "X", and
    ' the last non-zero one sets the code; their amounts still count toward the total.
    If lblPayAmt5.Tag <> 0 Then
      puRec.PayType = "5"
      ldPayAmt = ldPayAmt + lblPayAmt5.Tag
    End If
    If lblPayAmt6.Tag <> 0 Then
      puRec.PayType = "6"
      ldPayAmt = ldPayAmt + lblPayAmt6.Tag
    End If
    If lblPayAmt7.Tag <> 0 Then
      puRec.PayType = "7"
      ldPayAmt = ldPayAmt + lblPayAmt7.Tag
    End If
    If lblPayAmt8.Tag <> 0 Then
      puRec.PayType = "8"
      ldPayAmt = ldPayAmt + lblPayAmt8.Tag
    End If

    ' An empty entry (all zero against a non-zero check) or any over- or underpayment fails here
    ' and leaves the result False. With a zero check amount and no entries, the result is True and
    ' PayType is not set.
    If ldPayAmt <> puRec.CheckAmt Then
      Exit Function
    End If

    SetCheckPayAmt = True
NormalExit:
    On Error Resume Next
    Exit Function
Err_Renamed:
    Call ErrorProc(cProc)
    Resume NormalExit
  End Function
  ''' <summary>
  ''' Runs once from the constructor, so button captions and visibility are fixed for the life of
  ''' the form instance.
  ''' </summary>
  Private Sub initForm()
    On Error GoTo Err_Renamed

    '//設定Caption為無邊框
    C1SizerLight1.Enabled = False
    Me.Cursor = Cursors.WaitCursor
    DoEvents()
    initCaption(Me, False)
    ' The captions for buttons 1 to 4 come from getMainPayType; an empty caption hides that button
    ' and its amount label, so that slot cannot be entered in the dialog.
    Call getMainPayType(cmdPayAmt1.Text, cmdPayAmt2.Text, cmdPayAmt3.Text, cmdPayAmt4.Text)
    If cmdPayAmt1.Text = "" Then
      cmdPayAmt1.Visible = False
      lblPayAmt1.Visible = False
    End If
    If cmdPayAmt2.Text = "" Then
      cmdPayAmt2.Visible = False
      lblPayAmt2.Visible = False
    End If
    If cmdPayAmt3.Text = "" Then
      cmdPayAmt3.Visible = False
      lblPayAmt3.Visible = False
    End If
    If cmdPayAmt4.Text = "" Then
      cmdPayAmt4.Visible = False
      lblPayAmt4.Visible = False
    End If
    Me.Cursor = Cursors.Default
    DoEvents()

    C1SizerLight1.Enabled = True

NormalExit:
    On Error Resume Next
    Exit Sub
Err_Renamed:
    Call ErrorProc("initForm")
    Resume NormalExit

  End Sub

  Public Sub New()
    ' 此為設計工具所需的呼叫。
    InitializeComponent()

    ' 在 InitializeComponent() 呼叫之後加入任何初始設定。
    Call initForm()
  End Sub

  Private Sub cmdCashAmt_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCashAmt.Click
    On Error GoTo Err_Renamed

    Dim lsPrompt As String, lsInput As String
    lsInput = ""
    lsPrompt = ""
    ' The check amount text is passed as the second argument of ShowInput, while the other
    ' handlers pass a suggested amount as the third argument.
    If frmNumKey.ShowInput(lsInput, lblCheckAmt.Text, "") = False Then
      Exit Sub
    End If

    ' An empty entry leaves the current cash amount unchanged instead of setting it to zero.
    If lsInput = "" Then
      GoTo NormalExit
    End If
    ' Val reads only the leading number, so "12abc" gives 12 and non-numeric text gives 0.
    lblCashAmt.Tag = Val(lsInput)
    lblCashAmt.Text = Format(lblCashAmt.Tag, gAmtFmt)
NormalExit:
    On Error Resume Next
    Exit Sub
Err_Renamed:
    Call ErrorProc("cmdCashAmt_Click")
    Resume NormalExit
  End Sub
  Private Sub cmdPayAmt1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPayAmt1.Click
    On Error GoTo Err_Renamed

    Dim lsPrompt As String, lsInput As String
    Dim lsAmount As String, ldTotalAmt As Decimal
    Dim ldCheckAmt As Decimal
    Dim ldCashAmt As Decimal, ldPay1Amt As Decimal, ldPay2Amt As Decimal
    Dim ldPay3Amt As Decimal, ldPay4Amt As Decimal
    lsInput = ""
    lsPrompt = ""

    ldCheckAmt = lblCheckAmt.Tag
    ldCashAmt = lblCashAmt.Tag
    ldPay1Amt = lblPayAmt1.Tag
    ldPay2Amt = lblPayAmt2.Tag
    ldPay3Amt = lblPayAmt3.Tag
    ldPay4Amt = lblPayAmt4.Tag

    ' This slot's own current value is set to zero, so the suggestion is the remainder from the
    ' other slots. Example: check 1000, cash 300, slot 2 200 gives a total of 500 and a suggestion
    ' of 500.
    ldPay1Amt = New Decimal

    ' If cash already covers the whole check, cash is cleared and the full amount is offered for
    ' this slot. If nothing has been entered (total 0) or the other slots already go over the
    ' check, no amount is suggested.
    lsAmount = ""
    '塞現金金額

    If ldCashAmt = ldCheckAmt Then
      lblCashAmt.Text = ""
      lblCashAmt.Tag = 0
      lsAmount = ldCashAmt
    Else
      ldTotalAmt = ldCashAmt + ldPay1Amt + ldPay2Amt + ldPay3Amt + ldPay4Amt
      If ldTotalAmt > 0 Then
        If ldCheckAmt < ldTotalAmt Then
          lsAmount = ""
        Else
          lsAmount = ldCheckAmt - ldTotalAmt
        End If
      End If
    End If

    ' Cancelling the keypad leaves this slot's earlier amount as it was.
    If frmNumKey.ShowInput(lsInput, "", lsAmount) = False Then
      Exit Sub
    End If

    If lsInput = "" Then
      GoTo NormalExit
    End If

    lblPayAmt1.Tag = Val(lsInput)

    lblPayAmt1.Text = Format(lblPayAmt1.Tag, gAmtFmt)

NormalExit:
    On Error Resume Next
    Exit Sub
Err_Renamed:
    Call ErrorProc("cmdPayAmt1_Click")
    Resume NormalExit
  End Sub
  Private Sub cmdPayAmt2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPayAmt2.Click
    On Error GoTo Err_Renamed

    Dim lsPrompt As String, lsInput As String
    Dim lsAmount As String, ldTotalAmt As Decimal
    Dim ldCheckAmt As Decimal
    Dim ldCashAmt As Decimal, ldPay1Amt As Decimal, ldPay2Amt As Decimal
    Dim ldPay3Amt As Decimal, ldPay4Amt As Decimal
    lsInput = ""
    lsPrompt = ""

    ldCheckAmt = lblCheckAmt.Tag
    ldCashAmt = lblCashAmt.Tag
    ldPay1Amt = lblPayAmt1.Tag
    ldPay2Amt = lblPayAmt2.Tag
    ldPay3Amt = lblPayAmt3.Tag
    ldPay4Amt = lblPayAmt4.Tag

    ' This does the same as slot 1, but zeroes slot 2 when computing the remainder.
    ldPay2Amt = New Decimal

    lsAmount = ""
    '塞現金金額

    If ldCashAmt = ldCheckAmt Then
      lblCashAmt.Text = ""
      lblCashAmt.Tag = 0
      lsAmount = ldCashAmt
    Else
      ldTotalAmt = ldCashAmt + ldPay1Amt + ldPay2Amt + ldPay3Amt + ldPay4Amt
      If ldTotalAmt > 0 Then
        If ldCheckAmt < ldTotalAmt Then
          lsAmount = ""
        Else
          lsAmount = ldCheckAmt - ldTotalAmt
        End If
      End If
    End If

    If frmNumKey.ShowInput(lsInput, "", lsAmount) = False Then
      Exit Sub
    End If

    If lsInput = "" Then
      GoTo NormalExit
    End If
    lblPayAmt2.Tag = Val(lsInput)

    lblPayAmt2.Text = Format(lblPayAmt2.Tag, gAmtFmt)

NormalExit:
    On Error Resume Next
    Exit Sub
Err_Renamed:
    Call ErrorProc("cmdPayAmt2_Click")
    Resume NormalExit
  End Sub

  Private Sub cmdPayAmt3_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPayAmt3.Click
    On Error GoTo Err_Renamed

    Dim lsPrompt As String, lsInput As String
    Dim lsAmount As String, ldTotalAmt As Decimal
    Dim ldCheckAmt As Decimal
    Dim ldCashAmt As Decimal, ldPay1Amt As Decimal, ldPay2Amt As Decimal
    Dim ldPay3Amt As Decimal, ldPay4Amt As Decimal
    lsInput = ""
    lsPrompt = ""

    ldCheckAmt = lblCheckAmt.Tag
    ldCashAmt = lblCashAmt.Tag
    ldPay1Amt = lblPayAmt1.Tag
    ldPay2Amt = lblPayAmt2.Tag
    ldPay3Amt = lblPayAmt3.Tag
    ldPay4Amt = lblPayAmt4.Tag

    ' This does the same as slot 1, but zeroes slot 3 when computing the remainder.
    ldPay3Amt = New Decimal

    lsAmount = ""
    '塞現金金額

    If ldCashAmt = ldCheckAmt Then
      lblCashAmt.Text = ""
      lblCashAmt.Tag = 0
      lsAmount = ldCashAmt
    Else
      ldTotalAmt = ldCashAmt + ldPay1Amt + ldPay2Amt + ldPay3Amt + ldPay4Amt
      If ldTotalAmt > 0 Then
        If ldCheckAmt < ldTotalAmt Then
          lsAmount = ""
        Else
          lsAmount = ldCheckAmt - ldTotalAmt
        End If
      End If
    End If

    If frmNumKey.ShowInput(lsInput, "", lsAmount) = False Then

      Exit Sub
    End If

    If lsInput = "" Then
      GoTo NormalExit
    End If
    lblPayAmt3.Tag = Val(lsInput)

    lblPayAmt3.Text = Format(lblPayAmt3.Tag, gAmtFmt)

NormalExit:
    On Error Resume Next
    Exit Sub
Err_Renamed:
    Call ErrorProc("cmdPayAmt3_Click")
    Resume NormalExit
  End Sub
  Private Sub cmdPayAmt4_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPayAmt4.Click
    On Error GoTo Err_Renamed

    Dim lsPrompt As String, lsInput As String
    Dim lsAmount As String, ldTotalAmt As Decimal
    Dim ldCheckAmt As Decimal
    Dim ldCashAmt As Decimal, ldPay1Amt As Decimal, ldPay2Amt As Decimal
    Dim ldPay3Amt As Decimal, ldPay4Amt As Decimal
    lsInput = ""
    lsPrompt = ""

    ldCheckAmt = lblCheckAmt.Tag
    ldCashAmt = lblCashAmt.Tag
    ldPay1Amt = lblPayAmt1.Tag
    ldPay2Amt = lblPayAmt2.Tag
    ldPay3Amt = lblPayAmt3.Tag
    ldPay4Amt = lblPayAmt4.Tag

    ' This does the same as slot 1, but zeroes slot 4 when computing the remainder.
    ldPay4Amt = New Decimal

    lsAmount = ""
    '塞現金金額


    If ldCashAmt = ldCheckAmt Then
      lblCashAmt.Text = ""
      lblCashAmt.Tag = 0
      lsAmount = ldCashAmt
    Else
      ldTotalAmt = ldCashAmt + ldPay1Amt + ldPay2Amt + ldPay3Amt + ldPay4Amt
      If ldTotalAmt > 0 Then
        If ldCheckAmt < ldTotalAmt Then
          lsAmount = ""
        Else
          lsAmount = ldCheckAmt - ldTotalAmt
        End If
      End If
    End If


    If frmNumKey.ShowInput(lsInput, "", lsAmount) = False Then
      Exit Sub
    End If

    If lsInput = "" Then
      GoTo NormalExit
    End If

    lblPayAmt4.Tag = Val(lsInput)

    lblPayAmt4.Text = Format(lblPayAmt4.Tag, gAmtFmt)

NormalExit:
    On Error Resume Next
    Exit Sub
Err_Renamed:
    Call ErrorProc("cmdPayAmt4_Click")
    Resume NormalExit
  End Sub
  Private Sub cmdPayAmt5_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPayAmt5.Click
    On Error GoTo Err_Renamed

    Dim lsPrompt As String, lsInput As String
    Dim lsAmount As String
    Dim ldCheckAmt As Decimal
    Dim ldCashAmt As Decimal
    lsInput = ""
    lsPrompt = ""

    ldCheckAmt = lblCheckAmt.Tag
    ldCashAmt = lblCashAmt.Tag
    '輸入第二個付款金額時 將複式付款清除
    lblPayAmt1.Tag = 0
    lblPayAmt2.Tag = 0
    lblPayAmt3.Tag = 0
    lblPayAmt4.Tag = 0
    lblPayAmt1.Text = ""
    lblPayAmt2.Text = ""
    lblPayAmt3.Text = ""
    lblPayAmt4.Text = ""
    lsAmount = ""
    '塞現金金額

    If ldCashAmt = ldCheckAmt Then
      lblCashAmt.Text = ""
      lblCashAmt.Tag = 0
      lsAmount = ldCashAmt
    ElseIf ldCashAmt > ldCheckAmt Then
      lsAmount = ""
    Else
      lsAmount = ldCheckAmt - ldCashAmt
    End If

    If frmNumKey.ShowInput(lsInput, "", lsAmount) = False Then
      Exit Sub
    End If

    If lsInput = "" Then
      GoTo NormalExit
    End If

    lblPayAmt5.Tag = Val(lsInput)

    lblPayAmt5.Text = Format(lblPayAmt5.Tag, gAmtFmt)

NormalExit:
    On Error Resume Next
    Exit Sub
Err_Renamed:
    Call ErrorProc("cmdPayAmt5_Click")
    Resume NormalExit
  End Sub
  Private Sub cmdPayAmt6_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPayAmt6.Click
    On Error GoTo Err_Renamed

    Dim lsPrompt As String, lsInput As String
    Dim lsAmount As String
    Dim ldCheckAmt As Decimal
    Dim ldCashAmt As Decimal
    lsInput = ""
    lsPrompt = ""

    ldCheckAmt = lblCheckAmt.Tag
    ldCashAmt = lblCashAmt.Tag
    '輸入第二個付款金額時 將複式付款清除
    lblPayAmt1.Tag = 0
    lblPayAmt2.Tag = 0
    lblPayAmt3.Tag = 0
    lblPayAmt4.Tag = 0
    lblPayAmt1.Text = ""
    lblPayAmt2.Text = ""
    lblPayAmt3.Text = ""
    lblPayAmt4.Text = ""
    lsAmount = ""
    '塞現金金額

    If ldCashAmt = ldCheckAmt Then
      lblCashAmt.Text = ""
      lblCashAmt.Tag = 0
      lsAmount = ldCashAmt
    ElseIf ldCashAmt > ldCheckAmt Then
      lsAmount = ""
    Else
      lsAmount = ldCheckAmt - ldCashAmt
    End If

    If frmNumKey.ShowInput(lsInput, "", lsAmount) = False Then
      Exit Sub
    End If

    If lsInput = "" Then
      GoTo NormalExit
    End If

    lblPayAmt6.Tag = Val(lsInput)

    lblPayAmt6.Text = Format(lblPayAmt6.Tag, gAmtFmt)

NormalExit:
    On Error Resume Next
    Exit Sub
Err_Renamed:
    Call ErrorProc("cmdPayAmt6_Click")
    Resume NormalExit
  End Sub

  Private Sub cmdPayAmt7_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPayAmt7.Click
    On Error GoTo Err_Renamed

    Dim lsPrompt As String, lsInput As String
    Dim lsAmount As String
    Dim ldCheckAmt As Decimal
    Dim ldCashAmt As Decimal
    lsInput = ""
    lsPrompt = ""

    ldCheckAmt = lblCheckAmt.Tag
    ldCashAmt = lblCashAmt.Tag
    '輸入第二個付款金額時 將複式付款清除
    lblPayAmt1.Tag = 0
    lblPayAmt2.Tag = 0
    lblPayAmt3.Tag = 0
    lblPayAmt4.Tag = 0
    lblPayAmt1.Text = ""
    lblPayAmt2.Text = ""
    lblPayAmt3.Text = ""
    lblPayAmt4.Text = ""
    lsAmount = ""
    '塞現金金額

    If ldCashAmt = ldCheckAmt Then
      lblCashAmt.Text = ""
      lblCashAmt.Tag = 0
      lsAmount = ldCashAmt
    ElseIf ldCashAmt > ldCheckAmt Then
      lsAmount = ""
    Else
      lsAmount = ldCheckAmt - ldCashAmt
    End If

    If frmNumKey.ShowInput(lsInput, "", lsAmount) = False Then
      Exit Sub
    End If

    If lsInput = "" Then
      GoTo NormalExit
    End If

    lblPayAmt7.Tag = Val(lsInput)

    lblPayAmt7.Text = Format(lblPayAmt7.Tag, gAmtFmt)

NormalExit:
    On Error Resume Next
    Exit Sub
Err_Renamed:
    Call ErrorProc("cmdPayAmt7_Click")
    Resume NormalExit
  End Sub

  Private Sub cmdPayAmt8_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPayAmt8.Click
    On Error GoTo Err_Renamed

    Dim lsPrompt As String, lsInput As String
    Dim lsAmount As String
    Dim ldCheckAmt As Decimal
    Dim ldCashAmt As Decimal
    lsInput = ""
    lsPrompt = ""

    ldCheckAmt = lblCheckAmt.Tag
    ldCashAmt = lblCashAmt.Tag
    '輸入第二個付款金額時 將複式付款清除
    lblPayAmt1.Tag = 0
    lblPayAmt2.Tag = 0
    lblPayAmt3.Tag = 0
    lblPayAmt4.Tag = 0
    lblPayAmt1.Text = ""
    lblPayAmt2.Text = ""
    lblPayAmt3.Text = ""
    lblPayAmt4.Text = ""
    lsAmount = ""
    '塞現金金額

    If ldCashAmt = ldCheckAmt Then
      lblCashAmt.Text = ""
      lblCashAmt.Tag = 0
      lsAmount = ldCashAmt
    ElseIf ldCashAmt > ldCheckAmt Then
      lsAmount = ""
    Else
      lsAmount = ldCheckAmt - ldCashAmt
    End If

    If frmNumKey.ShowInput(lsInput, "", lsAmount) = False Then
      Exit Sub
    End If

    If lsInput = "" Then
      GoTo NormalExit
    End If

    lblPayAmt8.Tag = Val(lsInput)

    lblPayAmt8.Text = Format(lblPayAmt8.Tag, gAmtFmt)

NormalExit:
    On Error Resume Next
    Exit Sub
Err_Renamed:
    Call ErrorProc("cmdPayAmt8_Click")
    Resume NormalExit
  End Sub

  ''' <summary>
  ''' A throwaway record is used only to check the totals; hiding the form returns control to
  ''' ShowDialog in ShowForm, which then fills its own record.
  ''' </summary>
  Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
    On Error GoTo Err_Renamed

    Dim lsErrMsg As String

    Dim loRec As OCHECK
    loRec = New OCHECK
    ' On a mismatch the dialog stays open so the amounts can be corrected.
    If SetCheckPayAmt(loRec) = False Then
      lsErrMsg = _T("輸入付款金額錯誤", "")
      frmMsg.ShowMsg(lsErrMsg, "", False)
    Else
      mbOK = True
      Me.Hide()
    End If
NormalExit:
    On Error Resume Next
    Exit Sub
Err_Renamed:
    Call ErrorProc("cmdOK_Click")
    Resume NormalExit
  End Sub

  Private Sub cmdExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExit.Click
    ' Hides the form without setting mbOK, which ShowForm reset to False before the dialog opened,
    ' so the dialog counts as cancelled.
    Me.Hide()
  End Sub

  Private Sub cmdCheckAmt_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCheckAmt.Click

  End Sub
End Class
