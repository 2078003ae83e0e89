' Sends notification mail over SMTP, works out one day's sales against production counts into a
' grid, and moves the system business date forward. The three send functions follow the same path.
' They resolve the recipients, build an SmtpClient and a MailMessage, attach the file if it
' exists, and send. They then dispose both objects at ExitSub, and any error goes through
' ErrorHand and returns False. CalcProdDiffAmt walks grouped sales rows and calls CalcItem for
' each item that has a production row, returning its totals through ByRef arguments. Every query
' here is built in the module-level vSQL, which each step overwrites.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Runtime.InteropServices
Imports C1.Win.C1FlexGrid.Classic
Imports C1.Win.C1FlexGrid
Imports VB = Microsoft.VisualBasic

Partial Module bmBK3

  ''' <summary>
  ''' Chooses the SMTP account from the AP7MailType parameter. An empty psMailTo falls back to
  ''' AP7EMail joined with AP7EMail2, so two configured addresses "a@x" and "b@y" become "a@x/b@y"
  ''' and then "a@x,b@y".
  ''' </summary>
  Public Function SendAP7Mail(psMailTo As String, psSubject As String, psMailText As String, psAttachFile As String,
                       Optional pbSilentMode As Boolean = True) As Boolean
    Dim oSmtp As System.Net.Mail.SmtpClient
    Dim oMsg As System.Net.Mail.MailMessage
    Dim sMailTo, sMailType, s As String
    Dim bResult As Boolean = False
    Dim sSMTP, sFrom, sPassword, sLog As String
    Dim iPort As Integer
    Dim bEnableSSL As Boolean
    On Error GoTo ErrorHand
    sSMTP = "" : sFrom = "" : sPassword = "" : sLog = ""
    sMailTo = psMailTo
    If sMailTo = "" Then  '預設主管郵箱
      sMailTo = goFC.Param("AP7EMail")
      Dim sMailToVo As String = goFC.Param("AP7EMail2")   'vo郵箱
      If sMailToVo <> "" Then
        If sMailTo <> "" Then sMailTo &= "/"
        sMailTo &= sMailToVo
      End If
    End If
    ' MailAddressCollection.Add accepts a comma-separated list, so the slash form is turned into
    ' commas before it reaches oMsg.To.Add.
    If InStr(sMailTo, "/", CompareMethod.Text) > 0 Then  '主管有二人, 用 / 隔開
      sMailTo = sMailTo.Replace("/", ",")
    End If
    If sMailTo = "" Then
      s = bmBase._T("未設定主管郵箱") & ":" & bmBase._T("AP7EMail參數")
      WriteLog(s)
      Return bResult
    End If

    sMailType = goFC.Param("AP7MailType")
    ' An unrecognised type leaves the account empty, and its password lookup then fails into
    ' ErrorHand, returning False.
    Select Case sMailType.ToUpper
      Case "CUSTA"
        sFrom = "service@customer.example"
        sSMTP = "smtp.customer.example" : iPort = 587 : bEnableSSL = True
      Case "", "AP7"
        sFrom = "service@maker.example"
        sSMTP = "mail.maker.example" : iPort = 2525 : bEnableSSL = False
      Case "HINET"
        sFrom = "service@isp.example"
        sSMTP = "msa.hinet.net" : iPort = 25 : bEnableSSL = False
      Case "GMAIL"
        sFrom = "sender@mail.example"
        sSMTP = "smtp.gmail.com" : iPort = 587 : bEnableSSL = True
    End Select
    ' Each sender account's password is a setting (registry AP7\Mail, keyed by the account).
    sPassword = GetSetting("AP7", "Mail", sFrom, "")
    ' The log records the type and host before any connection is made, so a failed send can be
    ' matched to the configured server.
    s = "AP7EMailType: " & sMailType & "=>" & sSMTP
    WriteLog(s)
    oSmtp = New System.Net.Mail.SmtpClient
    oMsg = New System.Net.Mail.MailMessage

    oSmtp.Host = sSMTP
    oSmtp.Port = iPort : oSmtp.EnableSsl = bEnableSSL : oSmtp.UseDefaultCredentials = False
    oSmtp.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
    oSmtp.Credentials = New System.Net.NetworkCredential(sFrom, sPassword)

    oMsg.SubjectEncoding = System.Text.Encoding.UTF8
    oMsg.BodyEncoding = System.Text.Encoding.UTF8
    oMsg.IsBodyHtml = False
    oMsg.From = New System.Net.Mail.MailAddress(sFrom, _T("郵件通知服務"))
    oMsg.To.Add(sMailTo)
    oMsg.Subject = psSubject
    oMsg.Body = psMailText
    ' A missing attachment is only logged; the mail is still sent without it, and the function
    ' still returns True.
    If psAttachFile <> "" Then
      If Not FileExists(psAttachFile) Then
        WriteLog("SendAP7Mail: AttachFIle Not Found")
      Else
        oMsg.Attachments.Add(New System.Net.Mail.Attachment(psAttachFile))
      End If
    End If
    ' Send blocks until the server accepts or raises. bResult becomes True only when Send returns
    ' normally, and DoEvents then lets the UI process pending messages.
    oSmtp.Send(oMsg)
    DoEvents()
    bResult = True
' Both success and ErrorHand reach this point. If the error came before the objects were created,
' On Error Resume Next skips the failing Dispose calls on Nothing.
ExitSub:
    On Error Resume Next
    oMsg.Dispose() : oMsg = Nothing
    oSmtp.Dispose() : oSmtp = Nothing
    Return bResult

ErrorHand:
    Call bmBase.ErrorSave("SendAP7Mail")
    Resume ExitSub
  End Function

  ''' <summary>
  ''' Always uses the fixed host, port 587 and SSL declared below, whatever AP7MailType says. Unlike
  ''' SendAP7Mail, an empty psMailTo falls back only to AP7EMail, and sending waits on the
  ''' CheckCustReg result.
  ''' </summary>
  Public Function SendByHinet(psMailTo As String, psSubject As String,
                       psMailText As String, psAttachFile As String, Optional pbSilentMode As Boolean = True) As Boolean
    Dim oSmtp As System.Net.Mail.SmtpClient
    Dim oMsg As System.Net.Mail.MailMessage
    Dim sMailTo, s As String
    Dim bResult As Boolean = False

    On Error GoTo ErrorHand
    s = ""
    sMailTo = psMailTo
    If sMailTo = "" Then '預設主管郵箱
      sMailTo = goFC.Param("AP7EMail")
    End If
    If InStr(sMailTo, "/", CompareMethod.Text) > 0 Then  '主管有二人, 用 / 隔開
      sMailTo = sMailTo.Replace("/", ",")
    End If
    If sMailTo = "" Then
      s = bmBase._T("未設定主管郵箱") & ":" & bmBase._T("AP7EMail參數")
      WriteLog(s)
      Return bResult
    End If

    ' The password is read before the registration check, under the fixed sender account as its
    ' key.
    Dim sSMTP As String = "smtp.gmail.com", sFrom As String = "sender@mail.example",
      sPassword As String = GetSetting("AP7", "Mail", sFrom, "")
    Dim iPort As Integer = 587
    Dim bEnableSSL As Boolean = True
    ' Whatever text s holds after CheckCustReg returns is appended to the failure message, and the
    ' function returns False before any SMTP object exists.
    If Not CheckCustReg(gsAP7CID, s) Then
      s = bmBase._T("授權檢查失敗") & ":" & s
      WriteLog(s)
      ' pbSilentMode only decides whether the failure is also shown in a dialog; it is written to
      ' the log either way.
      If Not pbSilentMode Then
        frmMsg.ShowMsg(s)
      End If
      Return bResult
    End If

    oSmtp = New System.Net.Mail.SmtpClient
    oMsg = New System.Net.Mail.MailMessage

    oSmtp.Host = sSMTP
    oSmtp.Port = iPort
    oSmtp.Credentials = New System.Net.NetworkCredential(sFrom, sPassword)
    oSmtp.EnableSsl = bEnableSSL

    oMsg.SubjectEncoding = System.Text.Encoding.UTF8
    oMsg.BodyEncoding = System.Text.Encoding.UTF8
    oMsg.IsBodyHtml = False
    oMsg.From = New System.Net.Mail.MailAddress(sFrom, _T("郵件通知服務"))
    oMsg.To.Add(sMailTo)
    oMsg.Subject = psSubject
    oMsg.Body = psMailText
    If psAttachFile <> "" Then
      If Not FileExists(psAttachFile) Then
        WriteLog("SendAP7Mail: AttachFIle Not Found")
      Else
        oMsg.Attachments.Add(New System.Net.Mail.Attachment(psAttachFile))
      End If
    End If
    oSmtp.Send(oMsg)
    DoEvents()
    bResult = True
ExitSub:
    On Error Resume Next
    oMsg.Dispose() : oMsg = Nothing
    oSmtp.Dispose() : oSmtp = Nothing
    Return bResult

ErrorHand:
    Call bmBase.ErrorSave("SendByHinet")
    Resume ExitSub
  End Function

  ''' <summary>
  ''' Same steps and fixed account as SendByHinet; only the name passed to ErrorSave differs.
  ''' </summary>
  Public Function SendByGMail(psMailTo As String, psSubject As String,
                       psMailText As String, psAttachFile As String, Optional pbSilentMode As Boolean = True) As Boolean
    Dim oSmtp As System.Net.Mail.SmtpClient
    Dim oMsg As System.Net.Mail.MailMessage
    Dim sMailTo, s As String
    Dim bResult As Boolean = False

    On Error GoTo ErrorHand
    s = ""
    sMailTo = psMailTo
    If sMailTo = "" Then '預設主管郵箱
      sMailTo = goFC.Param("AP7EMail")
    End If
    If InStr(sMailTo, "/", CompareMethod.Text) > 0 Then  '主管有二人, 用 / 隔開
      sMailTo = sMailTo.Replace("/", ",")
    End If
    If sMailTo = "" Then
      s = bmBase._T("未設定主管郵箱") & ":" & bmBase._T("AP7EMail參數")
      WriteLog(s)
      Return bResult
    End If

    Dim sSMTP As String = "smtp.gmail.com", sFrom As String = "sender@mail.example",
      sPassword As String = GetSetting("AP7", "Mail", sFrom, "")
    Dim iPort As Integer = 587
    Dim bEnableSSL As Boolean = True
    If Not CheckCustReg(gsAP7CID, s) Then
      s = bmBase._T("授權檢查失敗") & ":" & s
      WriteLog(s)
      If Not pbSilentMode Then
        frmMsg.ShowMsg(s)
      End If
      Return bResult
    End If

    oSmtp = New System.Net.Mail.SmtpClient
    oMsg = New System.Net.Mail.MailMessage

    oSmtp.Host = sSMTP
    oSmtp.Port = iPort
    oSmtp.Credentials = New System.Net.NetworkCredential(sFrom, sPassword)
    oSmtp.EnableSsl = bEnableSSL

    oMsg.SubjectEncoding = System.Text.Encoding.UTF8
    oMsg.BodyEncoding = System.Text.Encoding.UTF8
    oMsg.IsBodyHtml = False
    oMsg.From = New System.Net.Mail.MailAddress(sFrom, _T("郵件通知服務"))
    oMsg.To.Add(sMailTo)
    oMsg.Subject = psSubject
    oMsg.Body = psMailText
    If psAttachFile <> "" Then
      If Not FileExists(psAttachFile) Then
        WriteLog("SendAP7Mail: AttachFIle Not Found")
      Else
        oMsg.Attachments.Add(New System.Net.Mail.Attachment(psAttachFile))
      End If
    End If
    oSmtp.Send(oMsg)
    DoEvents()
    bResult = True
ExitSub:
    On Error Resume Next
    oMsg.Dispose() : oMsg = Nothing
    oSmtp.Dispose() : oSmtp = Nothing
    Return bResult

ErrorHand:
    Call bmBase.ErrorSave("SendByGMail")
    Resume ExitSub
  End Function

  ''' <summary>
  ''' Fills pFG with one row per produced item and a final total row, and returns the day's totals
  ''' through the ByRef arguments. The columns are item, open-price flag, sales qty, counted qty,
  ''' sales amount, counted amount, qty difference and amount difference. Items whose PriceType is
  ''' "N" are matched to ProdRpt by name plus price, so "Cake" at 120 is looked up as "Cake(120)"
  ''' and flagged "Y".
  ''' </summary>
  Public Function CalcProdDiffAmt(psProdDate As String, pFG As C1FlexGridClassic,
    ByRef pdSalesAmt As Decimal, ByRef pdProdSales As Decimal, ByRef pdPriceDiffAmt As Decimal,
    ByRef pdNonProdAmt As Decimal, ByRef pdErrDeptAmt As Decimal) As Boolean
    Dim dItemAmt, dItemProdAmt, dSumSales As Decimal, dProdAmt As Decimal
    Dim dSumDiffAmt As Decimal, dDiffAmt As Decimal
    Dim iQty, dPrice, pQty As Decimal
    Dim rs, rs2 As FitsRS
    Dim s, sItemName, sRowText, sData, sPriceType As String
    Dim dNonProdAmt As Decimal
    Dim bResult As Boolean = False
    On Error GoTo ErrorHand

    ' Setting Rows to 1 keeps only the header row, so the duplicate check below starts by
    ' comparing against the header text.
    pFG.Rows = 1
    Dim sCol As String = _T("品名|OP|>銷售量|>盤銷量|>銷售額|>盤銷額|>差量|>差價")
    GridFunc.FGSetHeader(pFG, sCol)
    pFG.ColWidth(0) = 250 : pFG.ColWidth(1) = 50

    '先將實際銷售數及即時金額彙總
    vSQL = ""
    vSQL &= "SELECT i.ItemName, i.PriceType, i.Price, Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
    vSQL &= "  FROM ORDERI i Left Join Ocheck c "
    vSQL &= "    on i.RefCheckNo = c.CheckNo"
    vSQL &= " Where c.OPDate = " & goFC.QuotDate(psProdDate)
    vSQL &= "   AND c.BillTime <> '' "  '結帳時間為空者不算在內
    vSQL &= "   AND i.RefCheckNo <> '' "
    vSQL &= "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
    vSQL &= "   AND i.Price >= 0 "
    vSQL &= " GROUP BY i.ItemName, i.PriceType, i.Price"
    vSQL &= " Order BY i.ItemName, i.PriceType, i.Price"
    rs = goFC.Execute(vSQL)
    sRowText = ""
    Do While Not rs.EOF
      sItemName = rs("ItemName") : sPriceType = rs("PriceType")
      iQty = ValFS(rs("SumQty")) : dItemAmt = ValFS(rs("SumAmt"))
      dPrice = ValFS(rs("Price"))
      ' Every group's amount counts toward the sales total, including unmatched groups and groups
      ' skipped as repeats.
      dSumSales += dItemAmt
      If sPriceType = "N" Then
        s = sItemName & "(" & CStr(dPrice) & ")" : sData = "Y"
      Else
        s = sItemName : sData = ""
      End If
      '根據明細中的品名(帶出價格)去讀產線上的資料, 如果沒有資料則算入未產合計
      vSQL = "Select * From ProdRpt"
      vSQL &= " Where ProdDate = " & goFC.QuotDate(psProdDate)
      vSQL &= "   And ItemName = " & QuotStr(s)
      rs2 = goFC.Execute(vSQL)
      ' A name with no ProdRpt row for the date adds its amount to the non-produced total and gets
      ' no grid row.
      If rs2.EOF Then
        If dItemAmt <> 0 Then
          dNonProdAmt += dItemAmt
          sData = sItemName & "=>" & dItemAmt
        End If
      Else
        ' Because the query is ordered by ItemName, groups that share a name are adjacent. For
        ' example, "Tea" at 30 and "Tea" at 35 give one row, because the second group finds "Tea"
        ' already in the last row and CalcItem has summed both prices. Open-price groups always
        ' add a row.
        If sItemName <> pFG.Item(pFG.Rows - 1, 0) Or sData = "Y" Then
          ' CalcItem overwrites iQty and dItemAmt through ByRef with its own sums, filtered only
          ' by date and name. The row therefore shows CalcItem's figures rather than the group's.
          CalcItem(psProdDate, sItemName, sData, dPrice, iQty, pQty, dItemAmt, dItemProdAmt)
          dProdAmt += dItemProdAmt
          sRowText = s
          sRowText &= vbTab & sData
          sRowText &= vbTab & CStr(iQty)
          sRowText &= vbTab & CStr(pQty)
          sRowText &= vbTab & CStr(dItemAmt)
          sRowText &= vbTab & CStr(dItemProdAmt)
          sRowText &= vbTab & CStr(iQty - pQty)
          ' Counted amount minus sales amount: counted 3000 against sold 2800 writes 200. A zero
          ' difference leaves column 7 empty and adds nothing to the total.
          dDiffAmt = dItemProdAmt - dItemAmt
          If dDiffAmt <> 0 Then
            sRowText &= vbTab & CStr(dDiffAmt) : dSumDiffAmt += dDiffAmt
          End If
          pFG.AddItem(sRowText)
        End If
      End If
      rs.MoveNext()
    Loop
    ' The total row's columns 4, 5 and 7 are filled from sums over rows 1 to Rows-2, which covers
    ' the data rows and excludes the header and the total row itself.
    sRowText = "合計"
    pFG.AddItem(sRowText)

    pdSalesAmt = dSumSales : pdNonProdAmt = dNonProdAmt
    pdProdSales = dProdAmt : pdPriceDiffAmt = dSumDiffAmt
    pFG.Item(pFG.Rows - 1, 4) = pFG.Aggregate(AggregateEnum.Sum, 1, 4, pFG.Rows - 2, 4)
    pFG.Item(pFG.Rows - 1, 5) = pFG.Aggregate(AggregateEnum.Sum, 1, 5, pFG.Rows - 2, 5)
    pFG.Item(pFG.Rows - 1, 7) = pFG.Aggregate(AggregateEnum.Sum, 1, 7, pFG.Rows - 2, 7)

    '計算其他
    vSQL = " Select sum( i.Amt ) as sumAmt "
    vSQL &= "   From orderi i "
    vSQL &= " WHERE i.OPDate = " & goFC.QuotDate(psProdDate)
    vSQL &= "   and i.Price >= 0 "
    vSQL &= "   and ( i.refkptype = '' "
    vSQL &= "   or i.refkptype = 'DO' "
    vSQL &= "   or i.refkptype like 'K%' "
    vSQL &= "   or i.refkptype like 'R%'  ) "
    rs = goFC.Execute(vSQL)
    ' Appending "" turns a NULL sum (no matching rows) into an empty string before ValFS reads it.
    Dim dTotAmt As Decimal = ValFS(rs("SumAmt") & "")

    ' For example, a total of 10000 with 1500 not produced gives 8500.
    pdErrDeptAmt = dTotAmt - dNonProdAmt
    bResult = True
ExitSub:
    On Error Resume Next
    Return bResult

ErrorHand:
    Call bmBase.ErrorProc("CalcProdDiffAmt")
    Resume ExitSub
  End Function

  ''' <summary>
  ''' Returns the sold quantity and amount from OrderI and the counted quantity and amount from
  ''' ProdRPT for one item on one date, all through ByRef arguments.
  ''' </summary>
  Private Function CalcItem(psOPDate As String, psItemName As String, psOpenPrice As String, pdPrice As Decimal,
    ByRef pdQty As Decimal, ByRef pdProdQty As Decimal, ByRef pdAmt As Decimal, ByRef pdProdAmt As Decimal) As Boolean
    Dim rs As FitsRS
    Dim sItemKey As String
    Dim bResult As Boolean = False
    On Error GoTo ErrorHand

    ' Only open-price items use the "name(price)" key, and only for the ProdRPT lookup; the OrderI
    ' query filters by plain name and adds a Price condition instead.
    If psOpenPrice = "Y" Then
      sItemKey = psItemName & "(" & CStr(pdPrice) & ")"
    Else
      sItemKey = psItemName
    End If
    vSQL = "Select Sum(Qty) as SumQty, Sum(Amt) as SumAmt"
    vSQL &= " From OrderI "
    vSQL &= " Where OPDate = " & goFC.QuotDate(psOPDate)
    vSQL &= "   And ItemName = " & QuotStr(psItemName)
    ' Drops lines with positive quantity and zero amount: a line with Qty 2 and Amt 0 is excluded,
    ' while Qty 0 with Amt 0 still counts.
    vSQL &= "   And not ( Qty > 0 and Amt = 0 ) "   'CustID=1400
    If psOpenPrice = "Y" Then
      vSQL &= "  And Price = " & CStr(pdPrice)
    End If
    rs = goFC.Execute(vSQL)
    pdQty = ValFS(rs("SumQty")) : pdAmt = ValFS(rs("SumAmt"))

    vSQL = "Select (SaleQty * Price ) as SumAmt, SaleQty as SumQty  "
    vSQL &= " From ProdRPT "
    vSQL &= " Where ProdDate = " & goFC.QuotDate(psOPDate)
    vSQL &= "   And ItemName = " & QuotStr(sItemKey)
    rs = goFC.Execute(vSQL)
    ' With no ProdRPT row, both counted values become 0; otherwise only the first row's SaleQty
    ' times Price is read.
    If rs.EOF Then
      pdProdQty = 0 : pdProdAmt = 0
    Else
      pdProdQty = ValFS(rs("SumQty")) : pdProdAmt = ValFS(rs("SumAmt"))
    End If
    bResult = True
ExitSub:
    On Error Resume Next
    Return bResult

ErrorHand:
    Call bmBase.ErrorProc("CalcItem")
    Resume ExitSub
  End Function

  ''' <summary>
  ''' Writes pvSysDate into the OPDATE parameter, but only after three checks pass. Each refusal
  ''' sets pvErrMsg and leaves the return value False.
  ''' </summary>
  Public Function AutoUpdOPDate(pvOPDate As String, pvSysDate As String, ByRef pvErrMsg As String) As Boolean
    Dim rs As FitsRS
    Dim sMsg, sNoUpdOPDate As String

    On Error GoTo ErrorHand
    AutoUpdOPDate = False : sMsg = "" : sNoUpdOPDate = ""
    ' A missing NoUpdOPDate is treated as not set, and the comparison is in upper case, so "y"
    ' also blocks the update.
    If Not GetParamValue("NoUpdOPDate", sNoUpdOPDate) Then
      sNoUpdOPDate = ""
    Else
      sNoUpdOPDate = UCase(sNoUpdOPDate)
    End If
    If sNoUpdOPDate = "Y" Then
      pvErrMsg = _T("參數NoUpdOPDate設Y, 不調整營業日:") & pvOPDate : Exit Function
    End If

    'Check前面營業日都要結算完畢
    vSQL = "SELECT OrderPID FROM ORDERH"
    vSQL &= " WHERE OPDate is NULL "
    rs = goFC.Execute(vSQL)
    If Not rs.EOF Then
      pvErrMsg = _T("營業日有問題, 還有資料未結算, 無法自動更新營業日期") : Exit Function
    End If

    vSQL = "SELECT OrderPID FROM ORDERH"
    vSQL &= " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
    rs = goFC.Execute(vSQL)
    ' Any order already dated pvOPDate stops the update, and the message shows both the computer
    ' date and the system business date.
    If Not rs.EOF Then
      sMsg = _T("電腦日期為:") & pvSysDate
      sMsg &= vbCrLf & _T("系統營業日:") & pvOPDate
      sMsg &= vbCrLf & _T("營業日期有資料, 無法自動更新營業日期")
      pvErrMsg = sMsg : Exit Function
    End If

    vSQL = "UPDATE xxPARAM "
    vSQL &= " SET ParamValue = " & QuotStr(pvSysDate)
    vSQL &= " , Remark = " & QuotStr(gUserID)
    vSQL &= " , UpdDate = " & gGetDate
    vSQL &= " WHERE ParamID = 'OPDATE' "
    goFC.Execute(vSQL, vRecAffected)
    ' An update that touches no rows, for example when no OPDATE row exists, is reported as a
    ' failed parameter write.
    If vRecAffected < 1 Then
      pvErrMsg = _T("寫入系統參數失敗, 無法自動更新營業日期") : Exit Function
    End If

    AutoUpdOPDate = True
ExitSub:
    On Error Resume Next
    Exit Function

ErrorHand:
    Call ErrorProc("bmBK3_AutoUpdOPDate")
    Resume ExitSub
  End Function

End Module
