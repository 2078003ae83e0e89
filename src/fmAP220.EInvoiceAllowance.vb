' Builds an electronic-invoice allowance for one invoice from the database. It reads the invoice,
' its bill and the bill's order items, then turns each item, the service charge, the overcharge,
' the discounts and a rounding adjustment into colon-separated detail lines with a 5% tax split.
' When pbSaveTxt is set, it writes a comma-separated header plus those lines to a per-invoice text
' file and marks the invoice remark. In both modes getInvDiscData then loads the invoice header
' and InvE rows into an InvPrinter, which prints the allowance from the same line list.
Imports bmBase
Imports bmINVLib
Imports bmMDB

Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

#Region " Variable "

#End Region

#Region " Form Event "
#End Region

#Region " Function "
    '------------------------------------------------------------------------------------------------------------------------------------
    '性質:電子發票折讓
    '------------------------------------------------------------------------------------------------------------------------------------
    Private Function ProcInvE_Disc(ByVal psInvNo As String _
                                , ByVal psDiscCheckNo As String _
                                , ByVal psCheckNo As String _
                                , Optional ByVal pbSaveTxt As Boolean = True _
                                ) As Boolean
        ' Any runtime error jumps to ErrHand, so the function returns False; True is set only
        ' after printing has been requested.
        On Error GoTo ErrHand
        ProcInvE_Disc = False
        Dim vErrMsg As String
        Dim vInvDiscPath As String
        '---------------------------------------------------------------------
        vInvDiscPath = GetSetting("BK3", "IP", "InvE_Dir", "")
        ' The configured InvE_Dir is the base folder for the DISC subfolder that receives the
        ' allowance file; an empty setting stops before any database read.
        If vInvDiscPath = "" Then
            vErrMsg = "備份路徑錯誤(InvE_Dir)"
            frmMsg.ShowMsg(vErrMsg)
            Exit Function
        End If

        Dim oInvE As New OCHECK
        Dim vInvE As InvE_EXT = New InvE_EXT
        Dim vLineDscp As String
        Dim vTotTXAmt As Decimal
        Dim vTotNTAmt As Decimal
        Dim voRS As FitsRS
        Dim voRS1 As FitsRS
        Dim voRS2 As FitsRS
        Dim vInvPrinter As bmINVLib.InvPrinter
        Dim vStoreID As String
        Dim vRemark As String
        Dim vRemark1 As String
        Dim vItemName As String
        Dim vItemType As String
        Dim vKPType As String
        Dim vPriceCap As String
        Dim vPrice As Decimal
        Dim vQty As Decimal
        Dim vItemAmt As Decimal
        ' Holds the detail lines in the order they are built; the same list goes to the file
        ' writer and to the printer.
        Dim vTXItemList As List(Of String) = New List(Of String)
        Dim vAmt As Decimal
        Dim vNTDisc As Decimal
        Dim vPayType As String
        Dim vServiceAmt As Decimal
        Dim vItemCnt As Integer
        Dim vTaxedTotal As Decimal
        Dim vPrePrice As Decimal
        Dim vIAAmt As Decimal
        Dim vIDAmt As Decimal
        Dim vDiscLine As String
        Dim vDscpCode As String
        Dim vPickCode As String
        Dim vDscpText As String
        Dim bRet As Boolean
        Dim vChkInvNoS2A1 As Object
        Dim vSkipItem As Boolean
        Dim vDiscAmt As Decimal
        Dim vDiscTX As Decimal
        Dim vDiscNT As Decimal  '免稅折扣
        Dim vCheckTax As Decimal
        Dim vLineTax As Decimal
        Dim vTotNetAmt As Decimal
        Dim vTotTaxAmt As Decimal
        Dim vDisc_Tax As Decimal

        Dim vDiscDir As String
        Dim vFileNm As String

        ' The vInvE fields are reset first. Only InvDate, CheckNo, BNo, FileDate, InvAmt, PosID
        ' and, conditionally, CardNo are filled afterwards.
        vInvE.InvDate = ""
        vInvE.CheckNo = ""
        vInvE.BNo = ""
        vInvE.FileDate = ""
        vInvE.InvAmt = 0
        vInvE.CardNo = ""
        vInvE.RandomCode = ""
        vInvE.CarrierType = ""
        vInvE.CarrierCode = ""
        vInvE.LoveCode = ""
        vInvE.PayType = ""
        vInvE.SpecialAcctName = ""
        vInvE.InvPreTaxAmt = 0
        vInvE.TaxAmt = 0
        vInvE.NTAmt = 0
        vRemark1 = ""
        '---------------------------------------------------------------------
        vSQL = "Select * From Invoice Where InvNo = " & QuotStr(psInvNo)
        ' A missing invoice row shows a message and returns False before any file or update work.
        voRS = goFC.Execute(vSQL)
        If voRS.EOF Then
            vErrMsg = "查不到發票資料"
            frmMsg.ShowMsg(vErrMsg)
            Exit Function
        End If

        vInvE.InvDate = voRS.Item("InvDate") & ""
        vInvE.CheckNo = voRS.Item("CheckNo") & ""

        vInvE.BNo = voRS.Item("BNo") & ""
        vInvE.FileDate = voRS.Item("FileDate") & ""
        vInvE.InvAmt = ValFS(voRS.Item("InvAmt") & "")
        vRemark = voRS.Item("Remark") & ""
        vStoreID = voRS.Item("StoreID") & ""
        ' A remark longer than four characters that starts with "C/N:" carries a card number, and
        ' its last four characters go into CardNo.
        If LeftFS(vRemark, 4) = "C/N:" And Len(vRemark) > 4 Then
            vInvE.CardNo = "卡號末四碼:" & RightFS(vRemark, 4)
        End If
        vInvE.PosID = voRS.Item("PosID") & ""
        '---------------------------------------------------------------------
        vSQL = "Select * From OCheck Where CheckNo = " & QuotStr(vInvE.CheckNo)
        ' The bill's Discount, Service and Tax fields feed the discount, service-charge and
        ' overcharge lines built after the item loop.
        voRS1 = goFC.Execute(vSQL)
        If voRS1.EOF Then
            vErrMsg = "查不到帳單資料"
            frmMsg.ShowMsg(vErrMsg)
            Exit Function
        Else
            vPayType = voRS1.Item("PayType") & ""
            vDiscAmt = ValFS(voRS1.Item("Discount") & "")
            vServiceAmt = ValFS(voRS1.Item("Service") & "")
            vCheckTax = ValFS(voRS1.Item("Tax") & "")
        End If

        vSQL = "SELECT * "
        vSQL = vSQL & " From ORDERI i "
        vSQL = vSQL & " WHERE RefCheckNo =  " & QuotStr(vInvE.CheckNo)
        vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        ' Items billed to this check are read in order of order PID, time and list number, which
        ' fixes the order of the detail lines.
        voRS2 = goFC.Execute(vSQL)
        ' vTaxedTotal sums taxed items including tax, vTotNetAmt their pre-tax prices and
        ' vTotNTAmt the tax-free items. vTotTaxAmt is not reset here; it starts at zero because it
        ' is a fresh local.
        vTXItemList.Clear()
        vTotTXAmt = 0
        vIAAmt = 0
        vIDAmt = 0
        vTotNetAmt = 0
        vItemCnt = 0
        vTotNTAmt = 0
        vTaxedTotal = 0

        ' When chkInvNoS2A1 is "Y", zero-amount items of types S2, A1, T1, SX, AN and TN are left
        ' out of the allowance entirely.
        vChkInvNoS2A1 = GetSetting("BK3", "IP", "chkInvNoS2A1", "")
        Do While Not voRS2.EOF
            vItemName = voRS2.Item("ItemName") & ""
            vKPType = voRS2.Item("RefKPType") & ""
            vPriceCap = voRS2.Item("PriceCap") & ""
            vPrice = ValFS(voRS2.Item("Price") & "")
            vQty = ValFS(voRS2.Item("Qty") & "")
            vItemAmt = ValFS(voRS2.Item("Amt") & "")
            ' Quantity and price are kept only when both are whole numbers and multiply to the
            ' line amount. Otherwise the line collapses to quantity 1 at the full amount: 1.5 × 40
            ' = 60 becomes 1 × 60, and 3 × 33 with amount 100 becomes 1 × 100.
            If vQty <> Int(vQty) Then
                vQty = 1
                vPrice = vItemAmt
            End If
            If vPrice <> Int(vPrice) Then
                vQty = 1
                vPrice = vItemAmt
            End If
            If vPrice * vQty <> vItemAmt Then
                vQty = 1
                vPrice = vItemAmt
            End If

            ' The sign of the price is kept before a negative quantity is flipped. A return (qty
            ' -2, price 50) stays an item line, while a negative-priced line is treated as a
            ' discount below.
            vPrePrice = vPrice

            ' A negative quantity marks a return: the name gets "(退)" and the sign moves to the
            ' price, so qty -2 at 50 becomes qty 2 at -50 with amount -100.
            If vQty < 0 Then
                vItemName = vItemName & "(退)"
                vQty = vQty * -1
                vPrice = vPrice * -1
            End If

            vItemType = voRS2.Item("ItemType") & ""
            vSkipItem = False
            Select Case vItemType
                Case "S2", "A1", "T1", "SX", "AN", "TN"
                    If vItemAmt = 0 And vChkInvNoS2A1 = "Y" Then
                        vSkipItem = True
                    End If
            End Select

            If Not vSkipItem Then
                ' Negative-priced items get no line of their own. IA amounts are summed as
                ' negative values into vIAAmt, and every other type adds its size to vIDAmt, so an
                ' amount of -30 raises vIDAmt by 30.
                If vPrePrice < 0 Then
                    If vItemType = "IA" Then
                        vIAAmt = vIAAmt + vItemAmt
                    Else
                        vIDAmt = vIDAmt - vItemAmt
                    End If
                Else

                    If vPriceCap <> "" Then
                        vItemName = vItemName & "(" & vPriceCap & ")"
                    End If
                    If vItemType = "NT" Then
                        vTotNTAmt = vTotNTAmt + vItemAmt
                    Else
                        vTaxedTotal = vTaxedTotal + (vPrice * vQty)
                        ' Removes 5% tax from the unit price and rounds half up: 105 gives 100,
                        ' and 100 gives Int(95.2381 + 0.5) = 95. The line tax is the amount minus
                        ' price times quantity, so 2 × 100 at amount 200 gives price 95 and tax
                        ' 10.
                        vPrice = Int(Math.Round(Val(vPrice) / 1.05, 4) + 0.5)
                        vLineTax = vItemAmt - (vPrice * vQty)
                        vTotTaxAmt = vTotTaxAmt + vLineTax
                        If vItemAmt <> 0 Then   '問題單570
                            vTotNetAmt = vTotNetAmt + (vPrice * vQty)
                        End If
                    End If
                    ' Each detail line is name:qty:unit price:tax:amount, for example
                    ' "Tea:2:95:10:200". Tax-free lines put "NT" in the tax field and keep the
                    ' original price, and zero-amount lines show 0 as the price.
                    vLineDscp = vItemName & ":"
                    vLineDscp = vLineDscp & vQty & ":"
                    If vItemAmt = 0 Then
                        vLineDscp = vLineDscp & vItemAmt & ":"
                    Else
                        vLineDscp = vLineDscp & vPrice & ":"
                    End If
                    If vItemType = "NT" Then
                        vLineDscp = vLineDscp & "NT"
                    Else
                        vLineDscp = vLineDscp & vLineTax
                    End If
                    vLineDscp = vLineDscp & ":" & vItemAmt
                    ' vItemCnt is raised for every line appended to vTXItemList, including the
                    ' extra lines below.
                    vTotTXAmt = vTotTXAmt + vItemAmt
                    vItemCnt = vItemCnt + 1
                    vTXItemList.Add(vLineDscp)
                End If
            End If
            voRS2.MoveNext()
        Loop

        '服務費
        If vServiceAmt > 0 Then
            ' The service charge becomes its own taxed line under the same 5% rule: 50 gives price
            ' 48 and tax 2.
            vItemCnt = vItemCnt + 1
            vQty = 1
            vPrice = vServiceAmt
            vPrice = Int(Math.Round(Val(vPrice) / 1.05, 4) + 0.5)
            vLineTax = vServiceAmt - vPrice
            vTotTaxAmt = vTotTaxAmt + vLineTax
            vTotNetAmt = vTotNetAmt + (vPrice * vQty)
            vTaxedTotal = vTaxedTotal + vServiceAmt
            vLineDscp = "服務費" & ":"
            vLineDscp = vLineDscp & vQty & ":"
            vLineDscp = vLineDscp & vPrice & ":"
            vLineDscp = vLineDscp & vLineTax
            vLineDscp = vLineDscp & ":" & vServiceAmt
            vTXItemList.Add(vLineDscp)
        End If

        ' The bill's Tax field is listed as an overcharge line "溢收", split the same way and added
        ' to the taxed total.
        If vCheckTax > 0 Then
            vItemCnt = vItemCnt + 1
            vQty = 1
            vPrice = vCheckTax
            vPrice = Int(Math.Round(Val(vPrice) / 1.05, 4) + 0.5)
            vLineTax = vCheckTax - vPrice
            vTotTaxAmt = vTotTaxAmt + vLineTax
            vTotNetAmt = vTotNetAmt + (vPrice * vQty)
            vTaxedTotal = vTaxedTotal + vCheckTax
            vLineDscp = "溢收" & ":"
            vLineDscp = vLineDscp & vQty & ":"
            vLineDscp = vLineDscp & vPrice & ":"
            vLineDscp = vLineDscp & vLineTax
            vLineDscp = vLineDscp & ":" & vCheckTax
            vTXItemList.Add(vLineDscp)
        End If

        '折扣
        vDiscTX = vDiscAmt + vIDAmt

        ' The amount to allocate is the bill discount plus vIDAmt, the sizes of the
        ' negative-priced non-IA items.
        If vDiscTX > 0 Then   '應稅折扣
            ' The taxed discount is capped at the tax-inclusive taxed total. The remainder then
            ' goes to the tax-free total, up to vTotNTAmt. For example, a discount of 300 with
            ' a taxed total of 200 and a tax-free total of 50 writes a taxed line of -200 and a
            ' tax-free line of -50. No line is written for any amount beyond both totals.
            If vDiscTX <= vTaxedTotal Then
                vAmt = vDiscTX
                vDiscTX = 0
            Else
                vAmt = vTaxedTotal
                vDiscTX = vDiscTX - vTaxedTotal
            End If
            vItemCnt = vItemCnt + 1
            vQty = 1
            ' The discount line carries negative price, tax and amount. Int floors, so -100 gives
            ' Int(-95.238 + 0.5) = -95 and tax -5, which stays consistent with the half-up rule.
            vPrice = vAmt * -1
            vPrice = Int(Math.Round(Val(vPrice) / 1.05, 4) + 0.5)
            vLineTax = vAmt * -1 - vPrice
            vTotTaxAmt = vTotTaxAmt + vLineTax
            vTotNetAmt = vTotNetAmt + (vPrice * vQty)
            vLineDscp = "應稅折抵:"
            vLineDscp = vLineDscp & vQty & ":"
            vLineDscp = vLineDscp & vPrice & ":"
            vLineDscp = vLineDscp & vLineTax
            vLineDscp = vLineDscp & ":" & vAmt * -1
            vTXItemList.Add(vLineDscp)

            If vDiscTX > 0 Then  '免稅折扣
                If vDiscTX <= vTotNTAmt Then
                    vDiscNT = vDiscTX
                    vDiscTX = 0
                Else
                    vDiscNT = vTotNTAmt
                    vDiscTX = 0
                End If
                If vDiscNT > 0 Then
                    vItemCnt = vItemCnt + 1
                    vQty = 1
                    vPrice = vDiscNT * -1
                    ' The tax-free discount also lowers vTotNTAmt, so the later comparison with
                    ' the invoice amount uses the reduced tax-free total.
                    vTotNTAmt = vTotNTAmt + vPrice
                    vLineDscp = "免稅折扣:"
                    vLineDscp = vLineDscp & vQty & ":"
                    ' Tax-free discount lines carry a literal 0 in the tax field.
                    vLineDscp = vLineDscp & vPrice & ":0"
                    vLineDscp = vLineDscp & ":" & vDiscNT * -1
                    vTXItemList.Add(vLineDscp)
                End If
            End If
        ElseIf vDiscTX < 0 Then
            ' A negative combined discount is listed as a positive "折抵溢收" line: -21 gives price 20
            ' and tax 1.
            vItemCnt = vItemCnt + 1
            vQty = 1
            vPrice = vDiscTX * -1
            vPrice = Int(Math.Round(Val(vPrice) / 1.05, 4) + 0.5)
            vLineTax = vDiscTX * -1 - vPrice
            vTotTaxAmt = vTotTaxAmt + vLineTax
            vTotNetAmt = vTotNetAmt + (vPrice * vQty)
            vLineDscp = "折抵溢收:"
            vLineDscp = vLineDscp & vQty & ":"
            vLineDscp = vLineDscp & vPrice & ":"

            vLineDscp = vLineDscp & vLineTax
            vLineDscp = vLineDscp & ":" & vDiscTX * -1
            vTXItemList.Add(vLineDscp)
        End If

        '尾差-應稅金額
        vTotNetAmt = Int(vTotNetAmt)

        '尾差-免稅金額(不含IA)
        If bmBK3.gvCalAmtMode = "2" Then
            ' With calculation mode "2" the tax-free total is rounded half up, and otherwise it is
            ' truncated, so 12.5 becomes 13 or 12.
            vTotNTAmt = Int(vTotNTAmt + 0.5)
        Else
            vTotNTAmt = Int(vTotNTAmt)
        End If

        '尾差
        If (vTotNetAmt + vTotTaxAmt + vTotNTAmt) <> bmBase.ValFS(vInvE.InvAmt) Then
            ' When pre-tax plus tax plus tax-free totals miss the invoice amount, the gap becomes
            ' a "稅額調整" line. A gap of 21 gives price 20 and tax 1. Because price plus tax equals
            ' the gap, the three totals then add up exactly to the invoice amount.
            vDisc_Tax = bmBase.ValFS(vInvE.InvAmt) - (vTotNetAmt + vTotTaxAmt + vTotNTAmt)
            vItemCnt = vItemCnt + 1
            vQty = 1
            vPrice = vDisc_Tax
            vPrice = Int(Math.Round(Val(vPrice) / 1.05, 4) + 0.5)
            vLineTax = vDisc_Tax - vPrice
            vTotTaxAmt = vTotTaxAmt + vLineTax
            vTotNetAmt = vTotNetAmt + (vPrice * vQty)
            vLineDscp = "稅額調整:"
            vLineDscp = vLineDscp & vQty & ":"
            vLineDscp = vLineDscp & vPrice & ":"
            vLineDscp = vLineDscp & vLineTax
            vLineDscp = vLineDscp & ":" & vDisc_Tax
            vTXItemList.Add(vLineDscp)
        End If

        ' The description code is 3 when the tax-free total equals the whole invoice, in which
        ' case that total replaces the net amount in the header. It is 9 when both tax-free and
        ' pre-tax totals are positive, and 1 otherwise.
        vDscpCode = "1"
        If vTotNTAmt = bmBase.ValFS(vInvE.InvAmt) Then
            vTotNetAmt = vTotNTAmt
            vDscpCode = "3"
        ElseIf vTotNTAmt > 0 And vTotNetAmt > 0 Then
            vDscpCode = "9"
        End If

        If pbSaveTxt Then
            vSQL = "SELECT Code, Dscp "
            vSQL = vSQL & " From xxCODE "
            vSQL = vSQL & " Where CodeType = 'InvDiscDscp'  "
            vSQL = vSQL & " ORDER BY CODE "
            voRS = goFC.Execute(vSQL)
            If Not voRS.EOF Then
                ' When reason codes exist the user picks one, and cancelling leaves the text
                ' empty; only the picked text goes into the header line.
                If Not frmCombo.PickRST(voRS, vPickCode, vDscpText, _T("代碼"), _T("原因")) Then
                    vDscpText = ""
                    vPickCode = ""
                End If
            End If

            ' The file goes to DISC under InvE_Dir, created if missing, and is named after the
            ' invoice number. Any earlier file for the same invoice is deleted so the new one
            ' replaces it.
            vDiscDir = AddBackslash(vInvDiscPath, "\") & "DISC"
            If Not DirExists(vDiscDir) Then
                System.IO.Directory.CreateDirectory(vDiscDir)
            End If

            vFileNm = AddBackslash(vInvDiscPath, "\") & "DISC\" & psInvNo & ".txt"
            If bmBase.FileExists(vFileNm) Then
                System.IO.File.Delete(vFileNm)
                bmBase.DoEvents()
            End If
            ' The header holds, comma-separated: allowance check number, today's date, invoice
            ' date, buyer number, description code, pre-tax total, tax total and reason text.
            vDiscLine = psDiscCheckNo & ","
            vDiscLine = vDiscLine & FormatFS(Now, "yyyy/MM/dd") & ","
            vDiscLine = vDiscLine & FormatFS(vInvE.InvDate, "yyyy/MM/dd") & ","
            vDiscLine = vDiscLine & vInvE.BNo & ","
            vDiscLine = vDiscLine & vDscpCode & ","
            vDiscLine = vDiscLine & vTotNetAmt & ","
            vDiscLine = vDiscLine & vTotTaxAmt & ","
            vDiscLine = vDiscLine & vDscpText
            WriteLog("InvoiceDisc:" & vDiscLine)
            ' Resume Next around the writer lets a failure be caught here. It is logged and shown,
            ' and the function returns False before the invoice remark is touched.
            On Error Resume Next
            Err.Number = 0
            bmBK3.WriteInvE_Disc(vDiscLine, vTXItemList, vFileNm)
            If Err.Number <> 0 Then
                vMsg = "寫入電子發票上傳檔案有問題,發票號碼:" & psInvNo
                bmADODB.WriteAPLog(App.EXEName, "發票折讓", vMsg)
                WriteLog(vMsg)
                frmMsg.ShowMsg(vMsg)
                Exit Function
            End If
            ' Normal error handling resumes for the database update and printing.
            On Error GoTo ErrHand
            bmBase.DoEvents()
            ' The remark becomes "發票折讓" only after the file exists, overwriting any card-number
            ' remark. If the update does not touch exactly one row, the new file is deleted so
            ' file and database stay in step.
            vSQL = "UPDATE INVOICE SET Remark = " & QuotStr("發票折讓")
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE InvNo = " & QuotStr(psInvNo)
            goFC.Execute(vSQL, vRecAffected)

            If vRecAffected = 1 Then
                bmADODB.WriteAPLog(App.EXEName, "發票折讓", "發票號碼:" & psInvNo)
            Else
                If bmBase.FileExists(vFileNm) Then
                    System.IO.File.Delete(vFileNm)
                    bmBase.DoEvents()
                End If
                vMsg = "更新發票資料錯誤,發票號碼:" & psInvNo
                WriteLog(vMsg)
                frmMsg.ShowMsg(vMsg)
                Exit Function
            End If
        End If

        ' Printing happens in both modes with the same line list. bRet is False when the file was
        ' saved and True when pbSaveTxt is False.
        vInvPrinter = New InvPrinter

        If pbSaveTxt Then
            bRet = False
        Else
            bRet = True
        End If
        ' The return value of getInvDiscData is not checked, so printing is requested even when
        ' printer settings or invoice rows were missing.
        getInvDiscData(psInvNo, vInvPrinter)
        vInvPrinter.PrintInvDisc_T70E2(vTXItemList, bRet)
        ProcInvE_Disc = True

ExitSub:
        Exit Function
ErrHand:
        ' Reports the error under this function's name and leaves through ExitSub with the result
        ' still False.
        bmBase.ErrorProc("ProcInvE_Disc")
        Resume ExitSub
    End Function

    ''' <summary>
    ''' Configures poInvPrn through setInvPrinter and fills it from the Invoice row, then overrides
    ''' fields from InvE rows. It returns True only when both printer settings are present and both
    ''' lookups find rows.
    ''' </summary>
    Public Function getInvDiscData(ByVal psInvNo As String, ByRef poInvPrn As bmINVLib.InvPrinter) As Boolean
        On Error GoTo ErrHand
        getInvDiscData = False
        Dim vLineNo As Integer
        Dim vLineType As String
        Dim vLineText As String
        Dim voRS As FitsRS
        Dim vMsg As String
        Dim vErrMsg As String
        Dim vInvoicePrintType As String
        Dim vInvoicePrintPort As String
        Dim vNoDetail As String

        vInvoicePrintType = GetSetting("BK3", "IP", "InvPrintType", "")
        vInvoicePrintPort = GetSetting("BK3", "IP", "InvPrintPort", "")

        ' With either printer setting empty, only a log line is written and poInvPrn is left
        ' unfilled.
        If vInvoicePrintType = "" Or vInvoicePrintPort = "" Then
            WriteLog("InvPrintType or InvPrintPort is empty")
        Else
            setInvPrinter(vInvoicePrintType, vInvoicePrintPort, poInvPrn)
            WriteLog("setInvPrinte ok.")
            '-----

            vMsg = ""
            vSQL = "Select * From Invoice Where InvNo = " & QuotStr(psInvNo)
            voRS = goFC.Execute(vSQL)
            If voRS.EOF Then
                vErrMsg = "查不到發票資料"
                frmMsg.ShowMsg(vErrMsg)
            Else
                poInvPrn.InvNO = voRS.Item("InvNo") & ""
                poInvPrn.InvDate = voRS.Item("InvDate") & ""
                poInvPrn.StoreID = voRS.Item("StoreID") & ""
                poInvPrn.UserID = voRS.Item("UserID") & ""
                poInvPrn.POSID = voRS.Item("POSID") & ""
                poInvPrn.BNo = voRS.Item("BNo") & ""
                poInvPrn.CheckNo = voRS.Item("CheckNo") & ""
                poInvPrn.SCharge = ValFS(voRS.Item("SCharge") & "")
                poInvPrn.InvAmt = ValFS(voRS.Item("InvAmt") & "")
                ' These fields are cleared so that InvE rows, when present, are their only source.
                poInvPrn.RandomCode = ""
                poInvPrn.PayType = ""
                poInvPrn.InvPreTaxAmt = 0
                poInvPrn.NTAmt = 0
                '20141201 add 發票明細顯示模式
                vNoDetail = ""
                '-----
                vSQL = "Select * From InvE Where InvNo = " & QuotStr(psInvNo)
                vSQL = vSQL & " Order By ListNo "
                voRS = goFC.Execute(vSQL)
                If voRS.EOF Then
                    vErrMsg = "查不到InvE發票明細"
                    frmMsg.ShowMsg(vErrMsg)
                Else
                    Do While Not voRS.EOF
                        vLineNo = Convert.ToInt32(ValFS(voRS.Item("ListNo") & ""))
                        vLineType = voRS.Item("LineType") & ""
                        vLineText = voRS.Item("LineText") & ""
                        ' Rows with ListNo at or below zero carry header values keyed by LineType,
                        ' and positive rows are passed over. An InvAmt row replaces the amount
                        ' read from the Invoice table, and unknown types are ignored.
                        If vLineNo <= 0 Then
                            Select Case vLineType
                                Case "Random"
                                    poInvPrn.RandomCode = vLineText
                                Case "CheckNo"
                                    poInvPrn.CheckNo = vLineText
                                Case "BNO"
                                    poInvPrn.BNo = vLineText
                                Case "CarrierType"
                                    poInvPrn.CarrierType = vLineText
                                Case "CarrierCode"
                                    poInvPrn.CarrierCode = vLineText
                                Case "LoveCode"
                                    poInvPrn.LoveCode = vLineText
                                Case "InvPayType"
                                    poInvPrn.PayType = vLineText
                                Case "InvAmt"
                                    poInvPrn.InvAmt = ValFS(vLineText)
                                Case "InvPreTaxAmt"
                                    poInvPrn.InvPreTaxAmt = ValFS(vLineText)
                                Case "NTAmt"
                                    poInvPrn.NTAmt = ValFS(vLineText)
                                Case "Remark"
                                    poInvPrn.Remark = vLineText
                                Case "BottomLine1"
                                    poInvPrn.BottomLine1 = vLineText
                                Case "BottomLine2"
                                    poInvPrn.BottomLine2 = vLineText
                                Case "UCardLine_1"
                                    poInvPrn.InvE_UCardLine_1 = vLineText
                                Case "UCardLine_2"
                                    poInvPrn.InvE_UCardLine_2 = vLineText
                                Case "UCardLine_3"
                                    poInvPrn.InvE_UCardLine_3 = vLineText
                                Case "UCardLine_4"
                                    poInvPrn.InvE_UCardLine_4 = vLineText
                                Case "UCardLine_5"
                                    poInvPrn.InvE_UCardLine_5 = vLineText
                                Case "NoDetail"
                                    '20141201 add 發票明細顯示模式
                                    vNoDetail = vLineText
                                    '-----
                            End Select
                        End If
                        voRS.MoveNext()
                    Loop
                    ' True is set as soon as any InvE rows exist, even when none of them matched a
                    ' header type.
                    getInvDiscData = True
                End If
            End If
        End If

ExitSub:
        Exit Function
ErrHand:
        ' Reports the error under this function's name, and the function returns its current
        ' value, False unless the loop had finished.
        bmBase.ErrorProc("getInvDiscData")

        Resume ExitSub
    End Function
#End Region
End Class
