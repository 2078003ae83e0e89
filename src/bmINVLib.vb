' Builds invoice print data and stores invoice detail rows in the InvE table. setInvPrinter loads
' printer layout and header text from goFC parameters and registry settings. getInvData calls
' setInvPrinter, then reads one invoice back from the Invoice and InvE tables. In InvE, rows with
' ListNo 0 are control values keyed by LineType, and numbered rows are item lines shaped
' "name:qty:price:flag:amount". saveInvE and saveInvE_FIBO write that same layout for a new
' invoice and fill plsItems with the item strings they store. Errors go to handlers that log and
' Resume Next, so a failing statement is skipped and the routine goes on.
Imports BKADOEXP

Module bmINVLib
    ''' <summary>
    ''' Groups one invoice's header values: amounts are Decimal, and identifiers and codes are
    ''' strings.
    ''' </summary>
    Structure InvE_EXT
        Dim InvDate As String       '發票日期
        Dim FileDate As String    '廠商資料檔日期
        Dim CheckNo As String      '帳單號碼
        Dim BNo As String          '統一編號
        Dim CarrierCode As String      '提示載具碼
        Dim LoveCode As String         '愛心碼
        Dim PayType As String          '付帳方式
        Dim CarrierType As String      '載具種類
        Dim SpecialAcctName As String  '特殊客戶名稱
        Dim RandomCode As String       '隨機碼
        Dim InvPreTaxAmt As Decimal  '未稅金額 =1.9合併 (InvPreTaxAmt  拆到PreTaxAmt)
        Dim InvAmt As Decimal        '發票金額
        Dim TaxAmt As Decimal        '稅額
        Dim NTAmt As Decimal         '免稅金額
        Dim CardNo As String       'POS信用卡號
        Dim PosID As String        'POS機號
    End Structure
    ''' <summary>
    ''' Fills poInvPrn from the given type and port, the global store and POS IDs, and goFC
    ''' parameters. For the four header lines, later sources override earlier ones: first the
    ''' parameters, then chkPOSInvHead, then chkUseLocalBNo.
    ''' </summary>
    Sub setInvPrinter(ByVal psInvPrintType As String, ByVal psInvPrintPort As String, ByRef poInvPrn As InvPrinter)
        On Error GoTo errHand
        ' vSetValue is reused for every lookup, so each False branch assigns an explicit default
        ' rather than keeping the previous parameter's text.
        Dim vSetValue As String = ""
        poInvPrn.InvPrintType = psInvPrintType
        poInvPrn.InvPrintPort = psInvPrintPort
        poInvPrn.StoreID = gStoreID
        poInvPrn.POSID = gPOSID
        If goFC.GetParamValue("InvHead0", vSetValue) = False Then
            poInvPrn.Head0 = ""
        Else
            poInvPrn.Head0 = vSetValue
        End If
        If goFC.GetParamValue("InvHead1", vSetValue) = False Then
            poInvPrn.Head1 = ""
        Else
            poInvPrn.Head1 = vSetValue
        End If
        If goFC.GetParamValue("InvHead2", vSetValue) = False Then
            poInvPrn.Head2 = ""
        Else
            poInvPrn.Head2 = vSetValue
        End If

        If goFC.GetParamValue("InvHead3", vSetValue) = False Then
            poInvPrn.Head3 = ""
        Else
            poInvPrn.Head3 = vSetValue
        End If
        If goFC.GetParamValue("InvE_RemarkLine", vSetValue) = False Then
            poInvPrn.InvE_RemarkLine = ""
        Else
            poInvPrn.InvE_RemarkLine = vSetValue
        End If
        If goFC.GetParamValue("InvE_PrintCardNo", vSetValue) = False Then
            poInvPrn.InvE_PrintCardNo = ""
        Else
            ' The stored value is upper-cased, so a parameter of "y" is kept as "Y".
            poInvPrn.InvE_PrintCardNo = UCase(vSetValue)
        End If

        Dim viInvHeadSKip As Integer
        Dim vsInvPrintMark As String = ""
        Dim viInvTailJump As Integer
        Dim vsInvType As String
        ' Only the four listed printer types get InvType "3". Any other value, including an empty
        ' type, gets "2".
        Select Case poInvPrn.InvPrintType
            Case "SP300", "SP320", "SP200", "WP103"
                vsInvType = "3"
            Case Else
                vsInvType = "2"
        End Select
        poInvPrn.InvType = vsInvType
        If goFC.GetParamValue("InvPrintMark", vsInvPrintMark) = False Then
            vsInvPrintMark = ""
        End If

        ' GetSetting reads the registry under application "BK3", section "IP". When the flag is
        ' "Y", all four header lines are replaced, and a missing text key blanks its line.
        Dim vChkPOSInvHead = GetSetting("BK3", "IP", "chkPOSInvHead", "")
        If vChkPOSInvHead = "Y" Then
            poInvPrn.Head0 = GetSetting("BK3", "IP", "txtPOSInvHead0", "")
            poInvPrn.Head1 = GetSetting("BK3", "IP", "txtPOSInvHead1", "")
            poInvPrn.Head2 = GetSetting("BK3", "IP", "txtPOSInvHead2", "")
            poInvPrn.Head3 = GetSetting("BK3", "IP", "txtPOSInvHead3", "")
        End If
        '2017/02/24 因系統共用 依機器區分發票抬頭
        Dim vUseLocalBNo = GetSetting("BK35", "IP", "chkUseLocalBNo", "N")
        ' This flag is read under "BK35", while its header texts come from "BK3". It runs after
        ' the POS header block, so when both flags are "Y" these header texts win.
        If vUseLocalBNo = "Y" Then
            poInvPrn.Head0 = GetSetting("BK3", "IP", "txtInvHead0_E", "")
            poInvPrn.Head1 = GetSetting("BK3", "IP", "txtInvHead1_E", "")
            poInvPrn.Head2 = GetSetting("BK3", "IP", "txtInvHead2_E", "")
            poInvPrn.Head3 = GetSetting("BK3", "IP", "txtInvHead3_E", "")
        End If

        ' A missing InvHeadSkip or InvTailJump parameter gives 0. Otherwise the text is converted
        ' through ValFS and then CInt.
        If goFC.GetParamValue("InvHeadSkip", vSetValue) = False Then
            viInvHeadSKip = 0
        Else
            viInvHeadSKip = CInt(ValFS(vSetValue))
        End If
        poInvPrn.piInvHeadSKip = viInvHeadSKip
        If goFC.GetParamValue("InvTailJump", vSetValue) = False Then
            viInvTailJump = 0
        Else
            viInvTailJump = CInt(ValFS(vSetValue))
        End If
        poInvPrn.piInvTailJump = viInvTailJump

        ' Copies the global gvInvE_D into the printer, so it must be set before this call.
        poInvPrn.InvE_D = gvInvE_D
Exit Sub
errHand:
        ErrorProc("setInvPrinter")
        Resume Next
    End Sub
    ''' <summary>
    ''' Loads the invoice psInvNo for printing. It returns False without querying the database when
    ''' the registry has no printer type or port. It also returns False after a message when the
    ''' Invoice header or the InvE rows are missing. Items are appended to plsItems without clearing
    ''' it, so the caller should pass an empty list.
    ''' </summary>
    Function getInvData(ByVal psInvNo As String, ByRef poInvPrn As InvPrinter, ByRef plsItems As List(Of String)) As Boolean
        On Error GoTo errHand
        getInvData = False
        Dim viListNo As Integer
        Dim vLineText As String
        Dim vRST As FitsRS
        Dim vLineType As String
        Dim vMsg As String
        Dim vNoDetail As String
        Dim vInvPrintType As String = GetSetting("BK3", "IP", "InvPrintType", "")
        Dim vInvPrintPort As String = GetSetting("BK3", "IP", "InvPrintPort", "")
        If vInvPrintType = "" Or vInvPrintPort = "" Then
            Exit Function
        End If
        ' Runs first so that the header rows, layout and type are in place. The StoreID and POSID
        ' it sets are then replaced by the values stored on the invoice.
        setInvPrinter(vInvPrintType, vInvPrintPort, poInvPrn)
        Dim vsInvDate As String
        vsInvDate = ""
        vSQL = "Select * From Invoice Where InvNo = " & QuotStr(psInvNo, False)
        vRST = goFC.Execute(vSQL, 0)
        If vRST.EOF = True Then
            vMsg = "查不到發票資料"
            frmMsg.ShowMsg(vMsg, "", False)
        Else
            ' Each field is joined to "" so that a string is stored.
            poInvPrn.InvNO = "" & vRST("InvNo")
            poInvPrn.InvDate = "" & vRST("InvDate")
            poInvPrn.StoreID = "" & vRST("StoreID")
            poInvPrn.UserID = "" & vRST("UserID")
            poInvPrn.POSID = "" & vRST("POSID")
            poInvPrn.BNo = "" & vRST("BNo")
            poInvPrn.CheckNo = "" & vRST("CheckNo")
            poInvPrn.SCharge = ValFS("" & vRST("SCharge"))
            poInvPrn.InvAmt = ValFS("" & vRST("InvAmt"))
            ' Clears the fields that only InvE rows supply. Without this, values left from an
            ' earlier use of poInvPrn would survive when those rows are absent.
            poInvPrn.RandomCode = ""
            poInvPrn.PayType = ""

            poInvPrn.InvPreTaxAmt = 0
            poInvPrn.NTAmt = 0

            vNoDetail = ""
            ' Sorting by ListNo puts item rows in saved order. The ListNo 0 control rows sort
            ' ahead of them.
            vSQL = "Select * From InvE Where InvNo = " & QuotStr(psInvNo, False)
            vSQL = vSQL & " Order By ListNo "
            vRST = goFC.Execute(vSQL, 0)
            If vRST.EOF = True Then
                vMsg = "查不到InvE發票明細"
                frmMsg.ShowMsg(vMsg, "", False)
            Else
                Do Until vRST.EOF
                    viListNo = ValFS("" & vRST("ListNo"))
                    vLineType = "" & vRST("LineType")
                    vLineText = "" & vRST("LineText")
                    ' Numbered rows are printable item strings. Other rows set printer fields by
                    ' LineType, and they replace header values read above, such as CheckNo, BNo
                    ' and InvAmt. LineTypes not listed, such as the "PayType" row written by
                    ' saveInvE, are ignored.
                    If viListNo > 0 Then
                        plsItems.Add(vLineText)
                    Else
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
                                vNoDetail = vLineText
                        End Select

                    End If
                    vRST.MoveNext()
                Loop
                ' When no item rows exist, for example an invoice saved with only control rows,
                ' one summary line is built. With InvPreTaxAmt 952 and InvAmt 1000, and no
                ' txtInvTotalDscp setting, the line is "餐飲費:1:952: :1000".
                If plsItems.Count > 0 Then
                    getInvData = True
                Else
                    Dim vTotalDscp As String
                    Dim vInvEItem As String
                    vTotalDscp = Trim(GetSetting("BK3", "IP", "txtInvTotalDscp", ""))
                    If vTotalDscp = "" Then
                        vTotalDscp = "餐飲費"
                    End If
                    vInvEItem = vTotalDscp & ":"
                    vInvEItem = vInvEItem & "1" & ":"
                    vInvEItem = vInvEItem & poInvPrn.InvPreTaxAmt & ":"
                    vInvEItem = vInvEItem & " "
                    vInvEItem = vInvEItem & ":" & poInvPrn.InvAmt
                    plsItems.Add(vInvEItem)
                    getInvData = True
                End If
            End If
        End If

Exit Function
errHand:
        ErrorProc("getInvData")
        ' Resume Next continues after the failing statement, so the function can still reach a
        ' line that sets True after an error.
        Resume Next
    End Function

    ''' <summary>
    ''' Writes InvE rows for a new invoice from check puOCheck and its item recordset pRST, and
    ''' rebuilds plsItems to match the item rows. It also sets PayType, RandomCode, InvPreTaxAmt and
    ''' NTAmt on poInvPrn. When pvSetInvEAmt &gt; 0, one summary line replaces the item detail. It
    ''' returns True only when every AddNew succeeds. The first failed AddNew jumps to errExit, and
    ''' rows already added stay.
    ''' </summary>
    Function saveInvE(ByVal poInvPrn As InvPrinter, ByVal puOCheck As OCHECK, ByVal pRST As FitsRS,
          ByRef plsItems As List(Of String), Optional ByVal pvSetInvEAmt As Decimal = 0) As Boolean
        On Error GoTo errHand
        saveInvE = False
        Dim vInvE As InvE
        Dim vIAAmt As Decimal
        Dim vFUPriceCap As String
        Dim vInvEItem As String
        Dim vItemName As String
        Dim vItemType As String
        Dim vKPType As String
        Dim vPrice As Decimal
        Dim vQty As Decimal
        Dim vAmt As Decimal
        Dim vTotalDscp As String
        Dim vNtAmt As Decimal
        Dim vsPay1Cap As String = ""
        Dim vsPay2Cap As String = ""
        Dim vsPay3Cap As String = ""
        Dim vsPay4Cap As String = ""
        vInvE = New InvE
        Dim vInvNT As Object
        ' When chkInvNT is "Y", the service charge is counted as tax-free rather than taxable.
        vInvNT = GetSetting("BK3", "IP", "chkInvNT", "")

        ' Fills the captions of the four main pay types. The pay type switch below tests whether
        ' each caption starts with 信用卡.
        getMainPayType(vsPay1Cap, vsPay2Cap, vsPay3Cap, vsPay4Cap)

        Dim vCheckNo As String = puOCheck.CheckNo
        Dim vAmt2 As Decimal = puOCheck.CheckAmt
        Dim vService As Decimal = puOCheck.Service
        Dim vDiscount As Decimal = puOCheck.Discount
        Dim vCheckTax As Decimal = puOCheck.Tax
        Dim vPayType As String = puOCheck.PayType

        ' Maps the check's pay type to the invoice pay type. An empty pay type gives "1". Types
        ' "1" to "4" give "3" when the matching caption starts with 信用卡, and "5" otherwise. "X"
        ' and every other value give "5". For example, type "2" with Pay2 caption "信用卡VISA" gives
        ' "3".
        Dim vInvPayType As String
        Select Case vPayType
            Case ""
                vInvPayType = "1" '現金
            Case "1"  '於現金帳單,付現金
                If LeftFS(vsPay1Cap, 3) = "信用卡" Then
                    vInvPayType = "3" '現金帳單付信用卡
                Else
                    vInvPayType = "5" '現金帳單付現金
                End If
            Case "2"
                If LeftFS(vsPay2Cap, 3) = "信用卡" Then
                    vInvPayType = "3" '記帳帳單付信用卡
                Else
                    vInvPayType = "5" '記帳帳單付現金
                End If
            Case "3"
                If LeftFS(vsPay3Cap, 3) = "信用卡" Then
                    vInvPayType = "3" '招待帳單付信用卡
                Else
                    vInvPayType = "5" '招待帳單付現金
                End If
            Case "4"
                If LeftFS(vsPay4Cap, 3) = "信用卡" Then
                    vInvPayType = "3" '招待帳單付信用卡
                Else
                    vInvPayType = "5" '招待帳單付現金
                End If
            Case "X"
                vInvPayType = "5"
            Case Else
                vInvPayType = "5" '0->付打單日之現金
        End Select
        poInvPrn.PayType = vInvPayType

        ' One InvE object is reused for every row. Each block sets ListNo, LineType and LineText
        ' before AddNew, while POSID, OPDate, InvNo, Remark and StoreID stay the same. A block
        ' that skipped a field would reuse the previous row's value.
        vInvE.POSID = gPOSID
        vInvE.OPDate = gOPDate
        vInvE.InvNo = poInvPrn.InvNO
        vInvE.Remark = ""
        ' A StoreNo registry setting, when present, replaces the global store ID on every row.
        Dim vStoreNo As String = GetSetting("BK3", "IP", "StoreNo", "")
        If vStoreNo <> "" Then
            vInvE.StoreID = vStoreNo
        Else
            vInvE.StoreID = gStoreID
        End If

        ' Optional control rows are written only when their text is non-empty. getInvData reads
        ' each of these LineTypes back into the matching printer field.
        If poInvPrn.BNo <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "BNO"
            vInvE.LineText = poInvPrn.BNo
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.CarrierCode <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "CarrierCode"
            vInvE.LineText = poInvPrn.CarrierCode
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.CarrierType <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "CarrierType"
            vInvE.LineText = poInvPrn.CarrierType
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.LoveCode <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "LoveCode"
            vInvE.LineText = poInvPrn.LoveCode
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If
        If poInvPrn.CheckNo <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "CheckNo"
            vInvE.LineText = poInvPrn.CheckNo
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If
        ' Always written, even when the check pay type is empty. It keeps the raw check value, not
        ' the mapped invoice pay type.
        vInvE.ListNo = 0
        vInvE.LineType = "PayType"
        vInvE.LineText = vPayType
        If vInvE.AddNew(goFC) = False Then
            GoTo errExit
        End If

        ' The Select above always assigns a non-empty value, so this row is always written.
        If vInvPayType <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "InvPayType"
            vInvE.LineText = vInvPayType
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        ' Always written. LineText receives the amount as text.
        vInvE.ListNo = 0
        vInvE.LineType = "InvAmt"
        vInvE.LineText = poInvPrn.InvAmt
        If vInvE.AddNew(goFC) = False Then
            GoTo errExit
        End If

        If poInvPrn.Remark <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "Remark"
            vInvE.LineText = poInvPrn.Remark
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.BottomLine1 <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "BottomLine1"
            vInvE.LineText = poInvPrn.BottomLine1
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.BottomLine2 <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "BottomLine2"
            vInvE.LineText = poInvPrn.BottomLine2
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.InvE_UCardLine_1 <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "UCardLine_1"
            vInvE.LineText = poInvPrn.InvE_UCardLine_1
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If
        If poInvPrn.InvE_UCardLine_2 <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "UCardLine_2"
            vInvE.LineText = poInvPrn.InvE_UCardLine_2
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If
        If poInvPrn.InvE_UCardLine_3 <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "UCardLine_3"
            vInvE.LineText = poInvPrn.InvE_UCardLine_3
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If
        If poInvPrn.InvE_UCardLine_4 <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "UCardLine_4"
            vInvE.LineText = poInvPrn.InvE_UCardLine_4
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If
        If poInvPrn.InvE_UCardLine_5 <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "UCardLine_5"
            vInvE.LineText = poInvPrn.InvE_UCardLine_5
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If
        ' Always replaces any incoming RandomCode. GetSecureRandomNumber(9999) returns 0 to 9998,
        ' and Format pads it to four digits, so 7 becomes "0007".
        poInvPrn.RandomCode = Format(GetSecureRandomNumber(9999), "0000")
        vInvE.ListNo = 0
        vInvE.LineType = "Random"
        vInvE.LineText = poInvPrn.RandomCode
        If vInvE.AddNew(goFC) = False Then
            GoTo errExit
        End If

        Dim viListNo As Integer
        ' Running pre-tax total of the item lines. It is rounded to a whole number before being
        ' stored.
        Dim vInvE2PreTaxAmt As Decimal = 0 '先1.9合併 應開發票金額

        Dim vTaxDisc As Decimal
        Dim vDSC As Decimal
        Dim vSetInvEAmt As Decimal = pvSetInvEAmt
        If Val(poInvPrn.InvAmt) <> vAmt2 Then
        End If
        ' Cleared so that plsItems holds exactly the item strings written as numbered rows below.
        plsItems.Clear()

        ' Fixed-amount mode writes a NoDetail "Y" row and one line for the whole amount. With a
        ' BNo, the price is divided by 1.05. For example, 1050 becomes 1000 and the line is
        ' "消費合計:1:1000: :1000", because the amount field also uses the divided price. NTAmt is 0
        ' in this mode.
        If vSetInvEAmt > 0 Then
            vInvE.ListNo = 0
            vInvE.LineType = "NoDetail"
            vInvE.LineText = "Y" '未列餐飲
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If

            vPrice = vSetInvEAmt
            vQty = 1
            vTotalDscp = Trim(GetSetting("BK3", "IP", "txtInvTotalDscp", ""))
            If vTotalDscp = "" Then
                vTotalDscp = "消費合計"
            End If
            If poInvPrn.BNo <> "" Then
                vPrice = Math.Round(Val(vPrice) / 1.05, 4)
            End If
            vInvE2PreTaxAmt = vInvE2PreTaxAmt + vPrice * vQty
            vInvEItem = vTotalDscp & ":"
            vInvEItem = vInvEItem & vQty & ":"
            vInvEItem = vInvEItem & vPrice & ":"
            vInvEItem = vInvEItem & " "
            vInvEItem = vInvEItem & ":" & vPrice
            viListNo = viListNo + 1
            vInvE.ListNo = viListNo
            vInvE.LineType = ""
            vInvE.LineText = vInvEItem
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
            plsItems.Add(vInvEItem)
            ' Int(x + 0.5) rounds halves up. For example, 952.38 gives 952 and 952.5 gives 953.
            vInvE2PreTaxAmt = Int(vInvE2PreTaxAmt + 0.5)
            vNtAmt = 0
        Else
            ' Itemized mode walks every row of pRST, then adds the service, overcharge and
            ' discount lines from the check totals.
            vIAAmt = 0
            Dim vTransfer As Decimal = 0
            Dim vDiscTotal As Decimal '核對發票金額(依金額總計算起)
            vInvE2PreTaxAmt = 0
            viListNo = 0
            vNtAmt = 0
            Dim vInvETaxAmt As Decimal = 0  '發票內應稅消費 ,2016/01/25 調同TV問題=二聯式打印時,招待帳單內含service及調帳問題,及計算金額錯誤
            ' When chkInvNoS2A1 is "Y", zero-amount rows of types S2, A1, T1, SX, AN and TN are
            ' skipped entirely. They get no row, no list entry and no ListNo.
            Dim vCalInvNoS2A1 = GetSetting("BK3", "IP", "chkInvNoS2A1", "")
            Do Until pRST.EOF
                vItemName = "" & pRST("ItemName")
                vKPType = "" & pRST("RefKPType")
                vFUPriceCap = "" & pRST("PriceCap")
                vPrice = ValFS("" & pRST("Price"))
                vQty = ValFS("" & pRST("Qty"))
                vAmt = ValFS("" & pRST("Amt"))
                Dim vShowName As String
                ' For customer app RPSC, the item name is replaced by the KPType code description
                ' when one is found.
                If gvCustApp = "RPSC" Then
                    goFC.GetCodeDscp("KPType", vKPType, vShowName)
                    If vShowName <> "" Then
                        vItemName = vShowName
                    End If
                End If
                ' Any line with a fractional quantity or price, a price times quantity not equal
                ' to its amount, or a unit price of 1 is collapsed to quantity 1 at its amount.
                ' For example, qty 0.5 at 200 with amount 100 becomes qty 1 at 100. Likewise 30 at
                ' price 1 becomes qty 1 at 30.
                If vQty <> Int(vQty) Then
                    vQty = 1
                    vPrice = vAmt
                End If
                If vPrice <> Int(vPrice) Then
                    vQty = 1
                    vPrice = vAmt
                End If
                If vPrice * vQty <> vAmt Then
                    vQty = 1
                    vPrice = vAmt
                End If
                If vPrice = 1 Then
                    vQty = 1
                    vPrice = vAmt
                End If
                Dim vPrice0 As Decimal = vPrice
                ' A return is printed with a positive quantity and a negative price. For example,
                ' qty -2 at 100 with amount -200 becomes "(退)", qty 2 at -100, and the amount
                ' stays -200.
                If vQty < 0 Then
                    vItemName = vItemName & "(退)"
                    vQty = vQty * -1
                    vPrice = vPrice * -1
                End If
                vItemType = "" & pRST("ItemType")
                Select Case vItemType
                    Case "S2", "A1", "T1", "SX", "AN", "TN"
                        If vAmt = 0 And vCalInvNoS2A1 = "Y" Then
                            GoTo NextItem
                        End If
                    Case Else
                End Select
                ' vPrice0 keeps the sign from before the return flip. A returned item (negative
                ' qty, positive price) therefore still takes the normal branch below. Only lines
                ' whose stored price was negative come here. They are not saved and not added to
                ' plsItems. Their amount reaches the invoice only through vTransfer in the
                ' discount step, except IA lines, which go to vIAAmt instead.
                If vPrice0 < 0 Then
                    If vItemType = "IA" Then  '專算打一般標單的營業員當日回饋金
                        vIAAmt = vIAAmt + vAmt
                    Else
                        vTransfer = vTransfer - vAmt
                    End If
                    vInvEItem = vItemName & "(" & vPrice0 & ")" & ":" & vQty & ":0: :0"
                Else
                    ' The price caption is shown in parentheses after the item name.
                    If vFUPriceCap <> "" Then
                        vItemName = vItemName & "(" & vFUPriceCap & ")"
                    End If
                    ' NT items add their amount to the tax-free total only. Taxable items add
                    ' price times quantity to vInvETaxAmt before any 1.05 division, so that total
                    ' includes tax. They reach the pre-tax total only when their amount is
                    ' non-zero.
                    If vItemType = "NT" Then  '專算NT
                        vNtAmt = vNtAmt + vAmt
                    Else
                        vInvETaxAmt = vInvETaxAmt + vPrice * vQty
                        If poInvPrn.BNO <> "" Then  '備註拉到pInvPrint
                            vPrice = Math.Round(Val(vPrice) / 1.05, 4)
                        End If
                        If vAmt <> 0 Then
                            vInvE2PreTaxAmt = vInvE2PreTaxAmt + vPrice * vQty
                        End If
                    End If
                    ' Colons in the name become periods because colons separate the five fields. A
                    ' zero-amount line shows 0 as its price, and the fourth field is "NT" or a
                    ' space.
                    vInvEItem = Replace(vItemName, ":", ".") & ":"
                    vInvEItem = vInvEItem & vQty & ":"
                    If vAmt = 0 Then
                        vInvEItem = vInvEItem & vAmt & ":"
                    Else
                        vInvEItem = vInvEItem & vPrice & ":"
                    End If
                    If vItemType = "NT" Then  '專算NT
                        vInvEItem = vInvEItem & "NT"
                    Else
                        vInvEItem = vInvEItem & " "
                    End If
                    vInvEItem = vInvEItem & ":" & vAmt

                    ' ListNo increases only for rows actually saved, so numbered rows run 1, 2, 3
                    ' and so on with no gaps.
                    viListNo = viListNo + 1
                    vInvE.ListNo = viListNo
                    vInvE.LineType = ""
                    vInvE.LineText = vInvEItem
                    If vInvE.AddNew(goFC) = False Then
                        GoTo errExit
                    End If
                    plsItems.Add(vInvEItem)
                End If
NextItem:
                pRST.MoveNext()
            Loop
            ' The service charge becomes one line. With chkInvNT "Y" it is tax-free and flagged
            ' "NT". Otherwise it is taxable, its fourth field is empty, and only the price is
            ' divided by 1.05 when a BNo is present. The amount field always shows the raw service
            ' value.
            If vService <> 0 Then
                viListNo = viListNo + 1
                vInvE.ListNo = viListNo
                vInvE.LineType = ""
                vQty = 1
                vPrice = vService
                If vInvNT = "Y" Then
                    vNtAmt = vNtAmt + vPrice
                Else
                    vInvETaxAmt = vInvETaxAmt + vPrice * vQty
                    If poInvPrn.BNO <> "" Then  '備註拉到pInvPrint
                        vPrice = Math.Round(Val(vPrice) / 1.05, 4)
                    End If
                    vInvE2PreTaxAmt = vInvE2PreTaxAmt + vPrice * vQty
                End If
                vInvEItem = "服務費:"
                vInvEItem = vInvEItem & vQty & ":"
                vInvEItem = vInvEItem & vPrice & ":"
                If vInvNT = "Y" Then
                    vInvEItem = vInvEItem & "NT"
                End If
                vInvEItem = vInvEItem & ":" & vService
                vInvE.LineText = vInvEItem
                If vInvE.AddNew(goFC) = False Then
                    GoTo errExit
                End If
                plsItems.Add(vInvEItem)
            End If
            ' The check's tax amount is written as a taxable 溢收 line, using the same 1.05 rule as
            ' other taxable lines.
            If vCheckTax <> 0 Then
                viListNo = viListNo + 1
                vInvE.ListNo = viListNo
                vInvE.LineType = ""
                vQty = 1
                vPrice = vCheckTax
                vInvETaxAmt = vInvETaxAmt + vPrice * vQty
                If poInvPrn.BNO <> "" Then  '備註拉到pInvPrint
                    vPrice = Math.Round(Val(vPrice) / 1.05, 4)
                End If
                vInvE2PreTaxAmt = vInvE2PreTaxAmt + vPrice * vQty
                vInvEItem = "溢收:"
                vInvEItem = vInvEItem & vQty & ":"
                vInvEItem = vInvEItem & vPrice & ":"
                vInvEItem = vInvEItem & ":" & vCheckTax
                vInvE.LineText = vInvEItem
                If vInvE.AddNew(goFC) = False Then
                    GoTo errExit
                End If
                plsItems.Add(vInvEItem)
            End If
            ' vTransfer is positive for negative-amount lines, since each subtracts its negative
            ' amount. A discount of 50 plus one line at -30 gives a total of 80.
            vDiscTotal = vDiscount + vTransfer '折扣總和
            ' For RPSC, the check discount alone becomes a negative tax-free 會員調價 line. vDiscTotal
            ' is set to 0, so the split below does not run.
            If gvCustApp = "RPSC" And vDiscTotal <> 0 Then
                Dim vMDiscount As Decimal
                vMDiscount = vDiscount * -1
                vDiscTotal = 0
                viListNo = viListNo + 1
                vInvE.ListNo = viListNo
                vInvE.LineType = ""
                vQty = 1
                vPrice = vMDiscount
                vNtAmt = vNtAmt + vPrice
                vInvEItem = "會員調價:"
                vInvEItem = vInvEItem & vQty & ":"
                vInvEItem = vInvEItem & vPrice & ":NT"
                vInvEItem = vInvEItem & ":" & vMDiscount
                vInvE.LineText = vInvEItem
                If vInvE.AddNew(goFC) = False Then
                    GoTo errExit
                End If
                plsItems.Add(vInvEItem)
            End If
            ' A positive total is taken from the taxable total first, then from the tax-free
            ' total, and any rest is set to 0. With discount 300, taxable 200 and NT 50, the lines
            ' are 應稅折抵 -200 and 免稅折扣 -50. The remaining 50 gets no line. With taxable 0, a 應稅折抵
            ' line of 0 is still written.
            If vDiscTotal > 0 Then
                If vDiscTotal <= vInvETaxAmt Then
                    vTaxDisc = vDiscTotal
                    vDiscTotal = 0
                Else
                    vTaxDisc = vInvETaxAmt
                    vDiscTotal = vDiscTotal - vInvETaxAmt
                End If
                viListNo = viListNo + 1
                vInvE.ListNo = viListNo
                vInvE.LineType = ""
                vQty = 1
                vPrice = vTaxDisc * -1
                If poInvPrn.BNo <> "" Then  '備註拉到pInvPrint
                    vPrice = Math.Round(Val(vPrice) / 1.05, 4)
                End If
                vInvE2PreTaxAmt = vInvE2PreTaxAmt + vPrice * vQty
                vInvEItem = "應稅折抵:"
                vInvEItem = vInvEItem & vQty & ":"
                vInvEItem = vInvEItem & vPrice & ":"
                vInvEItem = vInvEItem & ":" & vTaxDisc * -1
                vInvE.LineText = vInvEItem
                If vInvE.AddNew(goFC) = False Then
                    GoTo errExit
                End If
                plsItems.Add(vInvEItem)
                If vDiscTotal > 0 Then
                    If vDiscTotal <= vNtAmt Then
                        vDSC = vDiscTotal
                        vDiscTotal = 0
                    Else
                        vDSC = vNtAmt
                        vDiscTotal = 0 ' 計算免稅折扣比例,強制抵掉免稅金
                    End If
                    If vDSC > 0 Then
                        viListNo = viListNo + 1
                        vInvE.ListNo = viListNo
                        vInvE.LineType = ""
                        vQty = 1
                        vPrice = vDSC * -1
                        vNtAmt = vNtAmt + vPrice
                        vInvEItem = "免稅折扣:"
                        vInvEItem = vInvEItem & vQty & ":"
                        vInvEItem = vInvEItem & vPrice & ":NT"
                        vInvEItem = vInvEItem & ":" & vDSC * -1
                        vInvE.LineText = vInvEItem
                        If vInvE.AddNew(goFC) = False Then
                            GoTo errExit
                        End If
                        plsItems.Add(vInvEItem)
                    End If
                End If
            ElseIf vDiscTotal < 0 Then   '【溢收】 小於0時 須在折扣 轉成 溢收
                ' A negative total is written as a positive taxable 折抵溢收 line. For example, -20
                ' becomes 20, or 19.0476 with a BNo.
                viListNo = viListNo + 1
                vInvE.ListNo = viListNo
                vInvE.LineType = ""
                vQty = 1
                vPrice = vDiscTotal * -1
                If poInvPrn.BNo <> "" Then  '備註拉到pInvPrint
                    vPrice = Math.Round(Val(vPrice) / 1.05, 4)
                End If
                vInvE2PreTaxAmt = vInvE2PreTaxAmt + vPrice * vQty
                vInvEItem = "折抵溢收:"
                vInvEItem = vInvEItem & vQty & ":"
                vInvEItem = vInvEItem & vPrice & ":"
                vInvEItem = vInvEItem & ":" & vDiscTotal * -1
                vInvE.LineText = vInvEItem
                If vInvE.AddNew(goFC) = False Then
                    GoTo errExit
                End If
                plsItems.Add(vInvEItem)
            End If
            vInvE2PreTaxAmt = Int(vInvE2PreTaxAmt + 0.5) '2014/06/20 四捨五入
            ' With gvCalAmtMode "2", the tax-free total is rounded half up. Otherwise it is
            ' truncated, so 12.7 gives 13 in mode "2" and 12 in any other mode.
            If gvCalAmtMode = "2" Then
                vNtAmt = Int(vNtAmt + 0.5) '2014/06/20 四捨五入
            Else
                vNtAmt = Int(vNtAmt)
            End If

            ' When the whole invoice is tax-free, the pre-tax amount is set to the tax-free
            ' amount.
            If vNtAmt = ValFS(poInvPrn.InvAmt) Then '存DB時調整
                vInvE2PreTaxAmt = vNtAmt
            End If
            ' The pre-tax amount is never stored above InvAmt. A larger value is logged and then
            ' capped.
            If vInvE2PreTaxAmt > ValFS(poInvPrn.InvAmt) Then
                WriteLog("SaveInvE:強制修正稅前金額(PreTaxAmt):" & vInvE2PreTaxAmt & "=>" & poInvPrn.InvAmt)
                vInvE2PreTaxAmt = ValFS(poInvPrn.InvAmt)
            End If
        End If
        ' Both modes reach here. The totals go onto the printer and into InvPreTaxAmt and NTAmt
        ' control rows, which getInvData reads back.
        poInvPrn.InvPreTaxAmt = vInvE2PreTaxAmt
        poInvPrn.NTAmt = vNtAmt

        vInvE.ListNo = 0
        vInvE.LineType = "InvPreTaxAmt"
        vInvE.LineText = poInvPrn.InvPreTaxAmt
        If vInvE.AddNew(goFC) = False Then
            GoTo errExit
        End If
        vInvE.ListNo = 0
        vInvE.LineType = "NTAmt"
        vInvE.LineText = poInvPrn.NTAmt
        If vInvE.AddNew(goFC) = False Then
            GoTo errExit
        End If

        ' Reached only when no AddNew failed. errExit skips this line, so the result stays False.
        saveInvE = True
errExit:

Exit Function
errHand:
        ErrorSave("SaveInvE", "")
        ' ErrorSave logs the error, and Resume Next continues with the following statement. A
        ' runtime error alone therefore does not stop the function from returning True.
        Resume Next
    End Function

    ''' <summary>
    ''' Returns a value from 0 to pMax - 1 by taking four random bytes as a UInt32 modulo pMax. A
    ''' pMax of 0 causes a division by zero.
    ''' </summary>
    Private Function GetSecureRandomNumber(ByVal pMax As Integer) As Integer
        Dim vBytes(3) As Byte
        Using vRng As New System.Security.Cryptography.RNGCryptoServiceProvider
            vRng.GetBytes(vBytes)
        End Using
        Return CInt(BitConverter.ToUInt32(vBytes, 0) Mod CUInt(pMax))
    End Function

    ''' <summary>
    ''' Writes the InvE rows for a single-line invoice covering the whole InvAmt, and puts that one
    ''' line in plsItems. POSID, OPDate, InvNo and StoreID come from poInvPrn rather than from
    ''' globals, and OPDate takes the invoice date. The Random row stores poInvPrn.RandomCode as
    ''' given. NTAmt is always 0.
    ''' </summary>
    Function saveInvE_FIBO(ByVal pvInvTotalDscp As String, ByVal poInvPrn As InvPrinter, ByRef plsItems As List(Of String)) As Boolean '增加參數接收TotalDscp
        On Error GoTo errHand
        saveInvE_FIBO = False
        Dim vInvE As InvE = New InvE
        Dim vPayType As String = ""
        Dim vInvEItem As String
        Dim vPrice As Decimal
        Dim vQty As Decimal
        Dim vTotalDscp As String
        Dim vCheckNo As String = poInvPrn.CheckNo

        ' As in saveInvE, this one InvE object is reused for every row below, with only ListNo,
        ' LineType and LineText changing.
        vInvE.POSID = poInvPrn.POSID
        vInvE.OPDate = poInvPrn.InvDate
        vInvE.InvNo = poInvPrn.InvNO
        vInvE.Remark = ""
        vInvE.StoreID = poInvPrn.StoreID

        If poInvPrn.BNo <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "BNO"
            vInvE.LineText = poInvPrn.BNo
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.CarrierCode <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "CarrierCode"
            vInvE.LineText = poInvPrn.CarrierCode
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.CarrierType <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "CarrierType"
            vInvE.LineText = poInvPrn.CarrierType
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.LoveCode <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "LoveCode"
            vInvE.LineText = poInvPrn.LoveCode
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.CheckNo <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "CheckNo"
            vInvE.LineText = poInvPrn.CheckNo
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If
        If vPayType <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "InvPayType"
            vInvE.LineText = vPayType
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        vInvE.ListNo = 0
        vInvE.LineType = "InvAmt"
        vInvE.LineText = poInvPrn.InvAmt
        If vInvE.AddNew(goFC) = False Then
            GoTo errExit
        End If

        If poInvPrn.Remark <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "Remark"
            vInvE.LineText = poInvPrn.Remark
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.BottomLine1 <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "BottomLine1"
            vInvE.LineText = poInvPrn.BottomLine1
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        If poInvPrn.BottomLine2 <> "" Then
            vInvE.ListNo = 0
            vInvE.LineType = "BottomLine2"
            vInvE.LineText = poInvPrn.BottomLine2
            If vInvE.AddNew(goFC) = False Then
                GoTo errExit
            End If
        End If

        vInvE.ListNo = 0
        vInvE.LineType = "Random"
        vInvE.LineText = poInvPrn.RandomCode
        If vInvE.AddNew(goFC) = False Then
            GoTo errExit
        End If


        Dim vInvE2PreTaxAmt As Decimal = 0

        plsItems.Clear()

        ' The description comes from pvInvTotalDscp, or 電腦週邊 when that is empty. With a BNo,
        ' InvAmt 2100 gives price 2000 and "電腦週邊:1:2000: :2000". Without a BNo, the line shows
        ' 2100 in both the price and amount fields.
        vPrice = poInvPrn.InvAmt
        vQty = 1
        vTotalDscp = pvInvTotalDscp
        If vTotalDscp = "" Then
            vTotalDscp = "電腦週邊"
        End If
        If poInvPrn.BNo <> "" Then
            vPrice = Math.Round(Val(vPrice) / 1.05, 4)
        End If
        vInvE2PreTaxAmt = vInvE2PreTaxAmt + vPrice * vQty
        vInvEItem = vTotalDscp & ":"
        vInvEItem = vInvEItem & vQty & ":"
        vInvEItem = vInvEItem & vPrice & ":"
        vInvEItem = vInvEItem & " "
        vInvEItem = vInvEItem & ":" & vPrice

        vInvE.ListNo = 1
        vInvE.LineType = ""
        vInvE.LineText = vInvEItem
        If vInvE.AddNew(goFC) = False Then
            GoTo errExit
        End If
        plsItems.Add(vInvEItem)

        ' Rounds half up to a whole number. This rounded value is what the InvPreTaxAmt row
        ' stores.
        vInvE2PreTaxAmt = Int(vInvE2PreTaxAmt + 0.5)
        poInvPrn.InvPreTaxAmt = vInvE2PreTaxAmt
        poInvPrn.InvPreTaxAmt = vInvE2PreTaxAmt
        poInvPrn.NTAmt = 0

        vInvE.ListNo = 0
        vInvE.LineType = "InvPreTaxAmt"
        vInvE.LineText = vInvE2PreTaxAmt
        If vInvE.AddNew(goFC) = False Then
            GoTo errExit
        End If
        vInvE.ListNo = 0
        vInvE.LineType = "NTAmt"
        vInvE.LineText = poInvPrn.NTAmt
        If vInvE.AddNew(goFC) = False Then
            GoTo errExit
        End If

        ' Reached only when every AddNew succeeded. A failure jumps to errExit and leaves the
        ' result False.
        saveInvE_FIBO = True
errExit:
Exit Function
errHand:
        ErrorSave("saveInvE_FIBO", "")
        ' ErrorSave logs the error, and Resume Next continues after the failing statement, as in
        ' saveInvE.
        Resume Next
    End Function

End Module
