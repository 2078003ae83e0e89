' Restores a voided check and moves a check's order items through a per-terminal text file.
' CheckUnVoid reads the amounts saved in the Remark fields of the voided OCHECK row and of its
' ORDERH, ORDERI and VCardLog rows, and writes them back within one transaction. TxnTmpFileSave
' writes a check's ORDERI rows for one date to TxnTmp_<POSID>.txt in the application folder, one
' tab-separated line per row with MenuItem data added. TxnTmpFileLoad reads that file into a grid
' and then deletes it. The file routines share only the file name, so Save must run before Load
' for any rows to appear.
Imports AP220.bmBase
Imports AP220.bmADODB
Imports ADODB
Imports AxVSPrinter8Lib
Imports System.IO.Ports
Imports System.IO
Imports C1.Win.C1FlexGrid.Classic
Imports C1.Win.C1FlexGrid


Partial Module bmBK3

    ''' <summary>
    ''' Returns True only when the OCHECK row and every linked ORDERH, ORDERI and VCardLog row have
    ''' been restored and committed; every other path returns False after showing a message.
    ''' </summary>
    Function CheckUnVoid(pvCheckNo As String)
        On Error GoTo ErrHandler
        Dim lvData As Object
        CheckUnVoid = False
        Dim lvRS As FitsRS
        Dim lvCheckNo As String = pvCheckNo
        Dim lvOrderPID As Object
        Dim lvTmp As String
        Dim lvOrderAmt, lvDiscount, lvTax, lvService, lvCheckAmt, lvCustTotal, lvCashAmt As String
        Dim lvPayAmt1, lvPayAmt2, lvPayAmt3, lvPayAmt4, lvDeductAmt, lvMiscAmt As String, lvStoreID As String
        Dim lvAmt, lvQty, lvTxnAmt, lvTxnPoint As Object
        Dim lvRNo As Object
        ' lbInTrans tells the exit block whether a rollback is still owed; it is set right after
        ' BeginTrans and cleared right after CommitTrans.
        Dim lbInTrans As Boolean = False

        vSQL = "Select * From OCHECK "
        vSQL &= " WHERE CheckNo = " & QuotStr(lvCheckNo, False)
        lvRS = goFC.Execute(vSQL, 0)
        If lvRS.EOF Then
            vMsg = _T("查詢交易帳單檔(OCHECK)錯誤.無法復原", "") & ":" & vbCrLf & lvCheckNo
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If
        lvStoreID = lvRS("StoreID") & ""
        lvTmp = lvRS("Remark") & ""
        ' Both the translated and the literal marker are accepted, so a check voided under either
        ' language setting can be restored.
        If Left(lvTmp, 2) <> _T("作廢", "") And Left(lvTmp, 2) <> "作廢" Then
            vMsg = _T("備份欄位格式錯誤", "")
            frmMsg.ShowMsg(vMsg, "", False)
            WriteLog(vMsg)
            Exit Function
        End If
        ' Only the two marker characters are stripped here, and the rest is split into
        ' "|"-separated amounts in the order used below; for example "作廢100|10|0|5|115|..." gives
        ' OrderAmt 100, Service 10, Discount 0, Tax 5 and CheckAmt 115.
        lvTmp = Mid(lvTmp, 3)
        lvData = Split(lvTmp, "|")
        ' With fewer than 13 fields, nothing has been written yet and the check stays voided.
        If UBound(lvData) < 12 Then
            vMsg = _T("OCheck備份欄位數錯誤.無法復原", "") & vbCrLf & lvTmp
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If
        lvOrderAmt = ValFS(lvData(0))
        lvService = ValFS(lvData(1))
        lvDiscount = ValFS(lvData(2))
        lvTax = ValFS(lvData(3))
        lvCheckAmt = ValFS(lvData(4))
        lvCustTotal = ValFS(lvData(5))
        lvCashAmt = ValFS(lvData(6))
        lvPayAmt1 = ValFS(lvData(7))
        lvPayAmt2 = ValFS(lvData(8))
        lvPayAmt3 = ValFS(lvData(9))
        lvPayAmt4 = ValFS(lvData(10))
        lvDeductAmt = ValFS(lvData(11))
        lvMiscAmt = ValFS(lvData(12))
        lvStoreID = lvStoreID

        ' OCHECK and its orders, items and card logs are restored together or not at all.
        goFC.BeginTrans()
        lbInTrans = True
        ' DelMark is cleared and the saved amounts overwrite the current ones, while StoreID,
        ' UserID and UpdDate take the session globals gStoreID, gUserID and gGetDate rather than
        ' stored values.
        vSQL = "UPDATE OCHECK SET DelMark = '' "
        vSQL &= " , OrderAmt = " & lvOrderAmt
        vSQL &= " , Service = " & lvService
        vSQL &= " , Discount = " & lvDiscount
        vSQL &= " , Tax = " & lvTax
        vSQL &= " , CheckAmt = " & lvCheckAmt
        vSQL &= " , CustTotal = " & lvCustTotal
        vSQL &= " , CashAmt = " & lvCashAmt
        vSQL &= " , PayAmt1 = " & lvPayAmt1
        vSQL &= " , PayAmt2 = " & lvPayAmt2
        vSQL &= " , PayAmt3 = " & lvPayAmt3
        vSQL &= " , PayAmt4 = " & lvPayAmt4
        vSQL &= " , DeductAmt = " & lvDeductAmt
        vSQL &= " , MiscAmt = " & lvMiscAmt
        vSQL &= " , Remark = " & QuotStr(lvStoreID, False)
        vSQL &= " , StoreID = " & QuotStr(gStoreID, False)
        vSQL &= " , UserID = " & QuotStr(gUserID, False)
        vSQL &= " , UpdDate = " & gGetDate
        vSQL &= " WHERE CheckNo = " & QuotStr(lvCheckNo, False)
        goFC.Execute(vSQL, 0)
        WriteAPLog(App.EXEName, _T("帳單復原", ""), _T("單號", "") & ":" & lvCheckNo, Nothing)

        ' Each order row on the check must carry a backup Remark with at least three "|" fields:
        ' the marker plus one character and the order amount, then CustTotal, then the Remark to
        ' put back.
        vSQL = "Select * From ORDERH "
        vSQL &= " WHERE CheckNo = " & QuotStr(lvCheckNo, False)
        lvRS = goFC.Execute(vSQL, 0)
        Do While Not lvRS.EOF
            lvTmp = lvRS("Remark") & ""
            lvRNo = ValFS(lvRS("RNo") & "")
            lvOrderPID = lvRS("OrderPID") & ""
            lvData = Split(lvTmp, "|")
            If UBound(lvData) < 2 Then
                vMsg = _T("OrderH備份欄位錯誤.無法復原", "") & vbCrLf & lvTmp
                frmMsg.ShowMsg(vMsg, "", False)
                ' Rows already updated, including OCHECK, are rolled back, and the function
                ' returns False.
                GoTo ExitPro
            End If
            ' Mid starts after the marker and one more character; with the two-character
            ' untranslated marker, "作廢 250" is read from position 4 and yields 250.
            lvOrderAmt = ValFS(Mid(lvData(0), Len(_T("作廢", "")) + 2))
            lvCustTotal = ValFS(lvData(1))
            lvStoreID = lvData(2)
            vSQL = "UPDATE ORDERH SET OrderAmt = " & lvOrderAmt
            vSQL &= " , CustTotal = " & lvCustTotal
            vSQL &= " , Remark = " & QuotStr(lvStoreID, False)
            vSQL &= " , UserID = " & QuotStr(gUserID, False)
            vSQL &= " WHERE RNo = " & lvRNo
            goFC.Execute(vSQL, 0)
            WriteAPLog(App.EXEName, _T("點單復原", ""), _T("單號", "") & ":" & lvOrderPID, Nothing)
            lvRS.MoveNext()
        Loop

        ' Order items are matched by RefCheckNo, not through the ORDERH rows. They restore Qty
        ' from the first field and Amt from the second, using the same marker offset as the
        ' orders.
        vSQL = "Select * From ORDERI "
        vSQL &= " WHERE RefCheckNo = " & QuotStr(lvCheckNo, False)
        lvRS = goFC.Execute(vSQL, 0)
        Do While Not lvRS.EOF
            lvTmp = lvRS("Remark") & ""
            lvRNo = ValFS(lvRS("RNo") & "")
            lvData = Split(lvTmp, "|")
            If UBound(lvData) < 2 Then
                vMsg = _T("OrderI備份欄位錯誤.無法復原", "") & vbCrLf & lvTmp
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo ExitPro
            End If
            lvQty = ValFS(Mid(lvData(0), Len(_T("作廢", "")) + 2))
            lvAmt = ValFS(lvData(1))
            lvStoreID = lvData(2)
            vSQL = "UPDATE ORDERI SET  Amt = " & lvAmt
            vSQL &= " , Qty = " & lvQty
            vSQL &= " , Remark = " & QuotStr(lvStoreID, False)
            vSQL &= " WHERE RNo = " & lvRNo
            goFC.Execute(vSQL, 0)
            lvRS.MoveNext()
        Loop

        ' Card log rows use the same layout and restore TxnAmt and TxnPoint; a check with no items
        ' or card logs simply skips these loops.
        vSQL = "Select * From VCardLog "
        vSQL &= " WHERE RefCheckNo = " & QuotStr(lvCheckNo, False)
        lvRS = goFC.Execute(vSQL, 0)
        Do While Not lvRS.EOF
            lvTmp = lvRS("Remark") & ""
            lvRNo = ValFS(lvRS("RNo") & "")
            lvData = Split(lvTmp, "|")
            If UBound(lvData) < 2 Then
                vMsg = _T("VCardLog備份欄位錯誤.無法復原", "") & vbCrLf & lvTmp
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo ExitPro
            End If
            lvTxnAmt = ValFS(Mid(lvData(0), Len(_T("作廢", "")) + 2))
            lvTxnPoint = ValFS(lvData(1))
            lvStoreID = lvData(2)
            vSQL = "UPDATE VCardLog SET  TxnAmt = " & lvTxnAmt
            vSQL &= " , TxnPoint = " & lvTxnPoint
            vSQL &= " , Remark = " & QuotStr(lvStoreID, False)
            vSQL &= " WHERE RNo = " & lvRNo
            goFC.Execute(vSQL, 0)
            lvRS.MoveNext()
        Loop
        ' Reaching the commit means every Remark parsed. Clearing lbInTrans before ExitPro keeps
        ' the shared exit block from rolling back committed work.
        goFC.CommitTrans()
        lbInTrans = False
        WriteLog("CheckUnVoid:" & _T("資料復原", "") & _T("單號", "") & ":" & lvCheckNo)
        CheckUnVoid = True

ExitPro:
        ' Errors are ignored from here on, so a failing rollback cannot re-enter the handler.
        On Error Resume Next
        If lbInTrans Then goFC.RollbackTrans()
        Exit Function
' Any runtime error during the updates is reported by ErrorProc and then lands in ExitPro, where
' an open transaction is rolled back.
ErrHandler:
        ErrorProc("fdBK3_CheckUnVoid")
        GoTo ExitPro
        Resume Next
    End Function

    ''' <summary>
    ''' Loads rows previously written by TxnTmpFileSave for this POS into the grid; a missing file
    ''' counts as success with nothing added.
    ''' </summary>
    Public Function TxnTmpFileLoad(ByRef pFG As C1FlexGridClassic) As Boolean
        On Error GoTo ErrHandler
        TxnTmpFileLoad = False
        Dim lvFN As String = App.Path & "\TxnTmp_" & gPOSID & ".txt"
        Dim lvFG As C1FlexGridClassic = pFG
        If FileExists(lvFN) = False Then
            TxnTmpFileLoad = True
            Exit Function
        End If
        Dim lvSR As New StreamReader(lvFN, System.Text.Encoding.Default)
        Dim lvTMP As String
        ' Each line goes to AddItem unchanged, so its tab-separated fields fill the grid's columns
        ' in the order TxnTmpFileSave wrote them, after any rows already present.
        Do Until lvSR.EndOfStream
            lvTMP = lvSR.ReadLine()
            lvFG.AddItem(lvTMP)
        Loop
        TxnTmpFileLoad = True

' The file is closed and deleted on both the success path and the error path, so its lines are
' consumed once; after an error partway through, the rows not yet loaded are lost.
ExitPro:
        On Error Resume Next
        lvSR.Close()
        File.Delete(lvFN)
        Exit Function
ErrHandler:
        ErrorProc("bmBK3_TxnTmpFileLoad")
        GoTo ExitPro
        Resume Next
    End Function
    ''' <summary>
    ''' Returns False and leaves any existing temp file untouched when the check has no ORDERI rows
    ''' on that date; otherwise it rewrites the file and returns True unless an error interrupts.
    ''' </summary>
    Function TxnTmpFileSave(pvOPDate As String, pvCheckNo As String)
        On Error GoTo ErrHandler
        TxnTmpFileSave = False

        vSQL = "Select * FROM ORDERI "
        vSQL &= "  WHERE OrderDate  = " & goFC.QuotDate(pvOPDate) & " "
        vSQL &= "   AND RefCheckNo = " & QuotStr(pvCheckNo, False)
        vSQL &= " ORDER BY RNo "
        Dim lvRS As FitsRS = goFC.Execute(vSQL, 0)
        If lvRS.EOF Then Exit Function

        Dim lvTypeNo, lvItemName, lvFileName As String
        Dim lvSteps As Integer = 0
        Dim lvRS2 As FitsRS
        Dim lvRemark, lvtmp As Object, lvCtrlFlag, lvAvailQty As String
        lvFileName = App.Path & "\TxnTmp_" & gPOSID & ".txt"
        ' The old file is removed before the loop, so the lines written below do not follow a
        ' previous check's rows.
        File.Delete(lvFileName)
        DoEvents()

        Do While Not lvRS.EOF
            lvSteps = 1 + lvSteps
            lvItemName = lvRS("ItemName") & ""
            lvTypeNo = lvRS("TypeNo") & ""

            ' Looks up the menu item by TypeNo and ItemName for its Remark, AvailQty and CtrlFlag;
            ' an item no longer on the menu gets empty values in those columns rather than
            ' stopping the save.
            vSQL = "Select * From MenuItem Where TypeNo = " & lvTypeNo
            vSQL &= " And ItemName = " & QuotStr(lvItemName, False)
            lvRS2 = goFC.Execute(vSQL, 0)
            If lvRS2.EOF Then
                lvRemark = ""
                lvCtrlFlag = ""
                lvAvailQty = ""
            Else
                lvRemark = lvRS2("Remark") & ""
                lvCtrlFlag = lvRS2("CtrlFlag") & ""
                lvAvailQty = lvRS2("AvailQty") & ""
            End If
            ' lvSteps numbers the lines from 1 in RNo order and fills column 0. The trailing
            ' markers give each field's hexadecimal column index, with column B always empty and
            ' column F ending the line without a tab.
            lvtmp = lvSteps & vbTab
            lvtmp &= lvRS("ItemName") & vbTab        '1
            lvtmp &= lvRS("PriceCap") & vbTab        '2
            lvtmp &= lvRS("Qty") & vbTab        '3
            lvtmp &= lvRS("Amt") & vbTab        '4
            lvtmp &= lvRS("Price") & vbTab        '5
            lvtmp &= lvRS("PriceType") & vbTab        '6
            lvtmp &= lvRS("ItemType") & vbTab        '7
            lvtmp &= lvRS("TypeNo") & vbTab        '8
            lvtmp &= lvRS("RefKPType") & vbTab        '9
            lvtmp &= lvRS("Remark") & vbTab        'A
            lvtmp &= "" & vbTab        'B
            lvtmp &= lvRemark & vbTab        'C
            lvtmp &= lvAvailQty & vbTab        'D
            lvtmp &= lvRS("ItemCode") & vbTab        'E
            lvtmp &= lvCtrlFlag                                                        'F
            WriteText(lvtmp, lvFileName, Nothing)
            lvRS.MoveNext()
        Loop
        TxnTmpFileSave = True

ExitPro:
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorProc("bmBK3_TxnTmpFileSave")
        GoTo ExitPro
        Resume Next
    End Function
End Module
