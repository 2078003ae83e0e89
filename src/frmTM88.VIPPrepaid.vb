' Reads a VIP customer's name and prepaid totals from a separate PostgreSQL database and returns
' them through ByRef arguments. It also builds grouped order-item rows in the fgTmp grid.
' GetVIPDwnPayAmt opens its own connection to the host in the VIPHost parameter and runs queries
' against Cust and Dwnpay. Both the normal path and the error handler end at EXITSUB, where the
' connection is closed. GetA1T1Remark walks ORDERI rows whose item name ends in "..", folding each
' run of A1/T1 rows into one grid line under the preceding row of another type.
Imports VB = Microsoft.VisualBasic

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each output is written only when its query runs and returns a row, so callers should
    ''' initialise the ByRef arguments. A missing host, a failed connection or an unknown customer
    ''' leaves the affected values as passed in.
    ''' </summary>
    Private Sub GetVIPDwnPayAmt(ByVal psCustNo As String, ByRef psVIPName As String, ByRef pdAddAmt As Decimal, ByRef pdDeductAmt As Decimal, ByRef pdBalAmt As Decimal, ByRef pdBalAmtInv As Decimal, ByRef pdBalAmtNoInv As Decimal, ByRef pdBalAmtDO As Decimal)
        'VIP已預收款 
        'VIP已預收退款
        'VIP尚有預收款  
        'VIP及辦處已開發票客戶溢收款
        'VIP在應收帳款系統沒有對應的客戶
        'VIP及辦處未開發票客戶溢收款
        On Error GoTo ErrHand


        Dim loCn As FitsConnection
        Dim loRs As FitsRS
        Dim lsHost As String
        Dim lsMsg As String
        Dim lsCN As String
        Dim lsPayType As String
        Dim lcBalAmtInv As Decimal
        Dim lcBalAmtNoInv As Decimal
        Dim lcBalAmtDO As Decimal

        lsHost = FitsDB.goFC.Param("VIPHost", "")
        '110.	增加VIPHost參數
        '說明： VIP每日自動同步密碼程式加入host+alias機制，否則VIP位置變動時整個程式得同時變動。
        If lsHost = "" Then
            lsMsg = bmBase._T("未設定VIP系統的IP位址(VIPHost)", "")
            Call frmMsg.ShowMsg(lsMsg, "", False)
        Else
            If Not loCn Is Nothing Then
                loCn.Close()
                loCn = Nothing
                Call bmBase.DoEvents()
            End If
            ' Only the server varies; the driver, database, port and login are fixed in the
            ' string.
            lsCN = "DRIVER={PostgreSQL Unicode};" + _
                    "DATABASE=FITSCRM;" + _
                        "SERVER=" & lsHost & ";" + _
                        "PORT=5432;" + _
                        "UID=IDSA;" + _
                        "PWD=<password>;"
            loCn = New FitsConnection(lsCN)

            ' The host is written to the log with the message so a wrong VIPHost value can be
            ' traced.
            If loCn.IsOpen = False Then
                lsMsg = bmBase._T("無法連線到VIP系統!!", "")
                Call bmBase.WriteLog(lsMsg & vbTab & lsHost)
                Call frmMsg.ShowMsg(lsMsg, "", False)
            Else
                'VIP 名稱
                bmADODB.vSQL = "Select * from Cust "
                bmADODB.vSQL = bmADODB.vSQL & " Where CustNo = " & QuotStr(psCustNo, False)
                loRs = loCn.Execute(bmADODB.vSQL, 0)
                If loRs.EOF = False Then
                    psVIPName = loRs("CustName") & ""
                End If


                '依VIP規則計算的已預收款     pdAddAmt (+)
                bmADODB.vSQL = "Select sum(amt) as sumamt from Dwnpay"
                bmADODB.vSQL = bmADODB.vSQL & " Where CustNo = " & QuotStr(psCustNo, False)
                bmADODB.vSQL = bmADODB.vSQL & " and amt >= 0 "
                loRs = loCn.Execute(bmADODB.vSQL, 0)
                If loRs.EOF = False Then
                    ' SUM over no matching rows returns NULL, which the & "" turns into an empty
                    ' string before ValFS converts it.
                    pdAddAmt = ValFS(loRs("sumamt") & "")
                End If

                '依VIP規則計算的已預收退款 pdDeductAmt (-)
                bmADODB.vSQL = "Select sum(amt) as sumamt from Dwnpay"
                bmADODB.vSQL = bmADODB.vSQL & " Where CustNo = " & QuotStr(psCustNo, False)
                bmADODB.vSQL = bmADODB.vSQL & " and amt < 0 "
                loRs = loCn.Execute(bmADODB.vSQL, 0)
                If loRs.EOF = False Then
                    ' Refunds are stored as negative amounts, so their sum is negated to give a
                    ' positive figure: -300 and -200 sum to -500, giving 500.
                    pdDeductAmt = ValFS(loRs("sumamt") & "") * -1
                End If

                '依VIP規則計算的尚有預收款   pdBalAmt
                pdBalAmt = pdAddAmt - pdDeductAmt

                ' Reset so that a paytype missing from the grouped result reports zero.
                lcBalAmtInv = 0
                lcBalAmtNoInv = 0
                lcBalAmtDO = 0
                'VIP及辦處已開發票客戶溢收款  pdBalAmtInv
                'VIP在應收帳款系統沒有對應的客戶        pdBalAmtNoInv
                'VIP及辦處未開發票客戶溢收款    pdBalAmtDO
                bmADODB.vSQL = "Select paytype, sum(amt) as sumamt from Dwnpay"
                bmADODB.vSQL = bmADODB.vSQL & " Where CustNo = " & QuotStr(psCustNo, False)
                bmADODB.vSQL = bmADODB.vSQL & " group by paytype "
                loRs = loCn.Execute(bmADODB.vSQL, 0)
                ' Grouping by paytype means "已開發票" and "贈送" each appear at most once and can be
                ' assigned directly. Every other paytype, including a null one (which becomes ""),
                ' is accumulated into NoInv: two other paytypes summing to 100 and 50 give 150.
                ' Unlike the totals above, these sums mix positive and negative amounts.
                While loRs.EOF = False
                    lsPayType = loRs("paytype") & ""
                    If lsPayType = "已開發票" Then
                        lcBalAmtInv = Val(loRs("sumamt") & "")
                    ElseIf lsPayType = "贈送" Then
                        lcBalAmtDO = Val(loRs("sumamt") & "")
                    Else
                        lcBalAmtNoInv = lcBalAmtNoInv + Val(loRs("sumamt") & "")
                    End If
                    loRs.MoveNext()
                End While

                ' Reached only after a successful connection; an empty result sets all three
                ' outputs to zero.
                pdBalAmtInv = lcBalAmtInv
                pdBalAmtNoInv = lcBalAmtNoInv
                pdBalAmtDO = lcBalAmtDO

            End If


        End If

EXITSUB:
        On Error Resume Next
        ' Resume Next lets Close fail silently when loCn was never created because VIPHost was
        ' empty.
        loCn.Close()
        loCn = Nothing
        Exit Sub
ErrHand:
        Call bmBase.ErrorProc("frmTM88_GetVIPDwnPayAmt")
        Resume EXITSUB
    End Sub


    '1.同一"A1"之下有"T1,T1,T2,T3,T4..."之時>>>
    '不要個別顯示 T1 T2項目
    Private Sub GetA1T1Remark(pvOrderPID, pvPrintDate, pvOrderTime)
        ' Rebuilds fgTmp from one order's ORDERI rows; the untyped parameters are compared as
        ' strings.
        On Error GoTo ErrHand

        Dim loRs As FitsRS
        Dim lvItemCode, lvItemName, lvPriceCap, lvRemark As Object
        Dim lsOrderPN As String 'T1..remark
        Dim lvPrice, lvQty, lvAmt As Object
        Dim lsRefKPType, lsItemType As Object
        Dim lvTotalAmt As Double
        Dim lvA1, lvT1PN As Object
        Dim lvA1Qty, lvA1Amt, lsA1Remark As Object
        Dim lvRNo As Object
        Dim lvLine As Object

        ' Setting Rows to 1 keeps only the first row, because AddItem below appends to whatever is
        ' already in the grid.
        fgTmp.Rows = 1
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERI"
        vSQL = vSQL & " Where OrderPID = " & QuotStr(pvOrderPID, False)
        ' An empty print date selects rows whose OPDate is null; otherwise rows are matched on
        ' OrderDate.
        If pvPrintDate = "" Then
            vSQL = vSQL & "   AND OPDate Is Null"
        Else
            vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(pvPrintDate)
        End If
        vSQL = vSQL & "   AND itemname like '%..' "
        ' When msPrintOrderListAll is "Y" or no time is given, every order time is included,
        ' sorted by FileDate and ListNo.
        If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
            vSQL = vSQL & "   ORDER BY FileDate, ListNo "
        Else
            vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime, False)
            vSQL = vSQL & "   ORDER BY ListNO"
        End If
        loRs = goFC.Execute(vSQL, 0)
        If loRs.EOF Then
        Else
            lsOrderPN = ""
            lvTotalAmt = 0
            lvT1PN = ""
            lvA1Qty = 0
            lvA1Amt = 0
            lvA1 = """"
            While Not loRs.EOF
                lvRNo = Val(loRs("RNo") & "")
                lsRefKPType = loRs("RefKPType") & ""
                lsItemType = loRs("ItemType") & ""
                lvItemCode = Val(loRs("ItemCode") & "")
                lvItemName = loRs("ItemName") & ""
                lvPriceCap = loRs("PriceCap") & ""
                lvRemark = loRs("Remark") & ""
                lvPrice = loRs("Price") & ""
                lvQty = Val(loRs("Qty") & "")
                lvAmt = Val(loRs("Amt") & "")

                ' The first row seeds the group header whatever its type. If it is A1 or T1, it
                ' also falls into the case below and lists itself.
                If lvT1PN = "" Then
                    lvT1PN = lvItemName
                    lsA1Remark = ""
                    lsOrderPN = ""
                    lvTotalAmt = 0
                    lvA1Qty = lvQty
                    lvA1Amt = lvAmt
                    lvA1 = lvRemark
                End If
                ' Example: header "Set" (qty 1, amount 100), then T1 "Tea" (qty 2, amount 30),
                ' then T1 "Cake" (amount 0). The list becomes "Teax2(30)/Cake" with lvTotalAmt 30,
                ' and the row total is 100 + 30 = 130.
                Select Case lsItemType
                    Case "A1", "T1"
                        If lsOrderPN = "" Then
                            lsOrderPN = lvItemName
                        Else
                            lsOrderPN = lsOrderPN + "/" + lvItemName
                        End If
                        If lvQty > 1 Then
                            lsOrderPN = lsOrderPN & "x" & lvQty
                        End If
                        If lvAmt > 0 Then
                            lsOrderPN = lsOrderPN & "(" & lvAmt & ")"
                        End If
                        lvTotalAmt = lvTotalAmt + lvAmt

                    ' Any other type closes the current group and starts a new one. A header with
                    ' no A1/T1 items after it writes no line.
                    Case Else
                        If Trim(lsOrderPN) <> "" Then
                            lvLine = lvT1PN & vbTab
                            lvLine = lvLine & lvA1Qty & vbTab
                            lvLine = lvLine & lvA1Amt & vbTab
                            ' Remark and item list are joined by a tab, so the grid line fills six
                            ' columns: header name, qty, amount, remark, item list and combined
                            ' amount.
                            lvLine = lvLine & (lvA1 + vbTab + lsOrderPN) & vbTab
                            lvLine = lvLine & (lvA1Amt + lvTotalAmt)
                            fgTmp.AddItem(lvLine)
                        End If
                        lvT1PN = lvItemName
                        lsA1Remark = ""
                        lsOrderPN = ""
                        lvTotalAmt = 0
                        lvA1Qty = lvQty
                        lvA1Amt = lvAmt
                        lvA1 = lvRemark

                End Select
                loRs.MoveNext()
            End While
            ' Flushes the last group, since no further header row arrives to trigger the write.
            If Trim(lsOrderPN) <> "" Then
                lvLine = lvT1PN & vbTab
                lvLine = lvLine & lvA1Qty & vbTab
                lvLine = lvLine & lvA1Amt & vbTab
                lvLine = lvLine & (lvA1 + vbTab + lsOrderPN) & vbTab
                lvLine = lvLine & (lvA1Amt + lvTotalAmt)
                fgTmp.AddItem(lvLine)
            End If
        End If


EXITSUB:
        On Error Resume Next
        Exit Sub
ErrHand:
        Call bmBase.ErrorProc("frmTM88_GetA1T1Remark")
        Resume EXITSUB
    End Sub

End Class
