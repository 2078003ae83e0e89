' Drives an external card terminal program (ECR.EXE) by exchanging fixed-width text files in
' SVC_DIR, or in C:\ECR when SVC_DIR is empty. DoSVCCard turns a payment item name into a
' transaction code and request fields, then calls ProcSVC. ProcSVC kills any running ECR, has
' WriteSVCText write ecr_in.dat, deletes ecr_out.dat and starts ECR. It then polls CheckSVCOUT
' until a reply appears, parses it with ReadSVCText, and acts on the response code, retrying by
' jumping back to L140. On success it writes a VCardLog row. The module-level IDs gvSVC_CouponID
' and gvSVC_CardAmtID steer both the requests and how ReadSVCText sorts the expand-file entries.
Imports System.Text

Module bmSVC
    ''' <summary>
    ''' Request fields that WriteSVCText packs into one line. Which fields reach the file depends on
    ''' TransType: Quantity is written only for 71 and 61, CouponID is blanked for 93, and for 90
    ''' ROC is split over two fields. SVCType and ItemType are never written; ProcSVC reads them to
    ''' choose what goes into VCardLog.
    ''' </summary>
    Structure UDT_SVC_InData
        Dim CardType As String
        Dim TransType As String
        Dim TransAmt As Decimal
        Dim ROC As String
        Dim Quantity As Decimal
        Dim CouponID As String
        Dim StoreID As String
        Dim CheckNo As String
        Dim TransDate As String
        Dim SVCType As String
        Dim ItemType As String       'C1:CB, == C2 , N:normal 
        Dim Expand As String
    End Structure

    ''' <summary>
    ''' Filled by ReadSVCText from fixed positions of ecr_out.dat, then from ecr_expand.dat
    ''' (BalPoint, CouponTag, TxnPoint, and Balance, which is recomputed there). ReadSVCText never
    ''' sets CheckNo, so callers preset it. VCardLog_RNo is set only by ProcSVC.
    ''' </summary>
    Structure UDT_SVC_OutData
        Dim CardType As String
        Dim TransType As String
        Dim ROC As String
        Dim CardNo As String
        Dim TransAmt As Decimal
        Dim TransDate As String
        Dim TransTime As String
        Dim ApprovalNO As String
        Dim RefNo As String
        Dim ResponseCode As String
        Dim TerminalID As String
        Dim ReferenceNo As String
        Dim StoreID As String
        Dim Balance As Decimal
        Dim ID1 As String
        Dim Amt1 As Decimal
        Dim ID2 As String
        Dim Amt2 As Decimal
        Dim ID3 As String
        Dim Amt3 As Decimal
        Dim ID4 As String
        Dim Amt4 As Decimal
        Dim MerchantID As String
        Dim flag As String
        Dim Tag As String
        Dim CheckNo As String
        ''' <summary>
        ''' Record number of the VCardLog row written by ProcSVC. ProcSVC resets it to 0 first, so 0
        ''' means no log row was written on this call.
        ''' </summary>
        Dim VCardLog_RNo As Long
        ''' <summary>
        ''' The raw response line, kept so ProcSVC can log it when the VCardLog insert fails.
        ''' </summary>
        Dim data As String
        '----------------------------------- 紅利/優惠券
        Dim BalPoint As Decimal   'BalancePointString[40]
        ''' <summary>
        ''' Comma-joined entries, each holding ID, item name, price, amount and expiry date
        ''' separated by tabs.
        ''' </summary>
        Dim CouponTag As String    ' 取出 ID,AMT,QTY分隔TAB
        Dim TxnPoint As Decimal
        Dim CouponID As String
    End Structure

    Public gvSVCTYPE As String = ""
    '---------------- 0:SVC 儲值 / 1: 積點 , 2: 優惠券
    ' 0: 儲值   1: 積點      2: 優惠券  ( cUser5 )

    Public gvSVCLastTxnFlag As String '同BK3.gLastTxnFlag '上筆交易是HDR Or LIG
    ''' <summary>
    ''' In ReadSVCText, block-99 entries with this ID add to BalPoint instead of being listed as
    ''' coupons. DoSVCCard sends it as CouponID for point transactions.
    ''' </summary>
    Public gvSVC_CouponID As String
    ''' <summary>
    ''' In ReadSVCText, block-99 entries with this ID add to Balance.
    ''' </summary>
    Public gvSVC_CardAmtID As String

    ''' <summary>
    ''' Folder holding ECR.EXE and the exchange files, with no trailing backslash. When empty, every
    ''' path falls back to C:\ECR; Windows paths ignore case, so C:\ecr and C:\ECR name the same
    ''' files.
    ''' </summary>
    Public SVC_DIR As String

    Private mvCouponID As String

    ''' <summary>
    ''' Builds the request from fixed-width fields in this order: card type, transaction type, a
    ''' 12-character amount, 12 of ROC, 10 of quantity, 10 of coupon ID, 18 of store ID, a
    ''' 2-character marker, 12 of date and 100 of Expand. The whole line goes to ecr_in.dat. Returns
    ''' False only if an error is raised after the old files are deleted.
    ''' </summary>
    Public Function WriteSVCText(ByRef puData As UDT_SVC_InData) As Boolean
        'length = 117
        'CB          3         ----------50清機 --------.
        'XXXXXXXX   8
        '00
        '			           4	交易序號  
        'XXXXXXXX   8
        '00           4      PLU      67
        '            code     20    抵      86
        'XXXXXXXXXXXXXXXX    16 -              2--G -----------102
        'ROC       12       --------------------------HWYYYYMMDDHHMI 
        'X         1
        '           20       -----------------------------

        On Error GoTo ErrHandle
        Dim sTxnMsg As String
        Dim sDateTime As String
        Dim sFileName As String
        Dim sStoreNo As String

        Dim blnOK As Boolean

        blnOK = False
        ' Kill raises an error when the file is absent, so errors are ignored here. Deleting
        ' ecr_out.dat keeps CheckSVCOUT from taking a stale reply as the answer to this request.
        On Error Resume Next
        '---將舊資料清除======================================================
        If SVC_DIR = "" Then
            Kill("C:\ECR\ecr_in.dat")
            Kill("C:\ECR\ecr_expand.dat")
            Kill("C:\ecr\ecr_out.dat")
        Else
            Kill(SVC_DIR & "\ecr_in.dat")
            Kill(SVC_DIR & "\ecr_expand.dat")
            Kill(SVC_DIR & "\ecr_out.dat")
        End If

        '刪除動作檔
        On Error GoTo ErrHandle
        sStoreNo = GetSetting("BK3", "IP", "StoreNo", "")
        sDateTime = FormatFS(Now(), "MMDDhhmmss")
        sTxnMsg = (puData.CardType)
        sTxnMsg = sTxnMsg & puData.TransType
        ' Type 93 with a zero amount sends 12 spaces instead of a zero-filled amount.
        If puData.TransType = "93" And ValFS(puData.TransAmt) = 0 Then
            sTxnMsg = sTxnMsg & Space(12)
        ElseIf puData.TransType = "90" Then
            ' The no-card query sends the card number in ROC: its first 12 characters fill the
            ' amount field as they are, and the rest fill the ROC field.
            sTxnMsg = sTxnMsg & FixLenLeft(Mid(puData.ROC, 1, 12), 12)
        Else
            ' Ten characters of amount followed by "00", so the field carries two implied
            ' decimals. ReadSVCText undoes this by dividing by 100: an amount of 150 goes out as
            ' 15000 hundredths.
            sTxnMsg = sTxnMsg & FixLenRightWith0(puData.TransAmt, 10) & "00"
        End If
        ' For type 90 the ROC field takes characters 13 onward of ROC. For a 16-digit card number,
        ' characters 1–12 fill the amount field and characters 13–16 plus padding fill this one.
        ' All other types take the first 12 characters.
        sTxnMsg = sTxnMsg & FixLenLeft(Mid(puData.ROC, IIf(puData.TransType = "90", 13, 1), 12), 12)

        ' Only types 71 and 61 carry a quantity, in the same form as the amount with two implied
        ' decimals. Every other type, including 72, gets ten spaces here.
        If puData.TransType = "71" Or puData.TransType = "61" Then
            sTxnMsg = sTxnMsg & FixLenRightWith0(puData.Quantity, 8) & "00"
        Else
            sTxnMsg = sTxnMsg & Space(10)
        End If

        If puData.TransType = "93" Then
            sTxnMsg = sTxnMsg & Space(10)
        Else
            sTxnMsg = sTxnMsg & FixLenLeft(Mid(puData.CouponID, 1, 10), 10)
        End If
        ' Store IDs longer than 18 characters are cut, so they cannot shift the later fields.
        sTxnMsg = sTxnMsg & FixLenLeft(Mid(puData.StoreID, 1, 18), 18)
        If puData.TransType = "93" Then
            sTxnMsg = sTxnMsg & "  "
        Else
            sTxnMsg = sTxnMsg & "G "
        End If
        If puData.TransDate <> "" Then                         '洗付款值的日期, 方便跟 EDC  log 比對 (有時候SVC有問題要鎖 edc log in IT)
            sTxnMsg = sTxnMsg & FixLenLeft(puData.TransDate, 12)
        Else
            sTxnMsg = sTxnMsg & FixLenLeft(sDateTime, 12)
        End If

        ' Expand is padded or cut to 100 characters, which fixes the length of the whole request
        ' line.
        sTxnMsg = sTxnMsg & FixLenLeft(puData.Expand, 100) ' UDT_SVC_Indata.Expand

        If SVC_DIR = "" Then
            sFileName = "C:\ECR\ecr_in.dat"
        Else
            sFileName = SVC_DIR & "\ecr_in.dat"
        End If

        Call WriteStr(sTxnMsg, sFileName, Nothing)
        ' Reached only when WriteStr raised no error.
        blnOK = True
' The request is logged on both success and failure. Resume Next keeps a logging error from
' changing the result.
EndFunc:
        On Error Resume Next
        WriteLog("WriteSVC: " & sTxnMsg)
        Return blnOK

ErrHandle:
        ' ErrorSave records the failure, and the function then returns False through EndFunc.
        ErrorSave("bmSVC_WriteSVCText", "")
        Resume EndFunc

    End Function

    ''' <summary>
    ''' Parses the first non-blank line of ecr_out.dat by fixed positions into puData, then folds in
    ''' ecr_expand.dat if it exists. Returns False when the reply file is missing, blank or shorter
    ''' than 85 characters, or, for any type other than 50, when the card number is empty or all
    ''' zeros.
    ''' </summary>
    Public Function ReadSVCText(ByRef puData As UDT_SVC_OutData) As Boolean
        Dim ecrReader As IO.StreamReader
        Dim ecrReader_expand As IO.StreamReader
        Dim xIndex As Integer
        Dim blnOK As Boolean
        Dim sMsg As String
        Dim sTmp As String
        Dim sID As String
        Dim sFileName As String
        Dim sValue As String
        Dim iTotalCount As Integer
        Dim sLen As String
        Dim sData As String
        Dim sStr As String
        Dim sName As String
        Dim sExpireDate As String
        Dim sCoupon As String
        Dim cPrice As Decimal
        Dim cCouponAmt As Decimal

        On Error GoTo ErrHandle

        blnOK = False

        If SVC_DIR = "" Then
            sFileName = "C:\ecr\ecr_out.dat"
        Else
            sFileName = SVC_DIR & "\ecr_out.dat"
        End If

        If FileExists(sFileName) = False Then
            sMsg = gPOSID & " : 找不到檔案" & sFileName
            WriteLog(sMsg)
            GoTo EndFunc
        End If
        sValue = ""
        ecrReader = New IO.StreamReader(sFileName, Encoding.Default)
        ' Only the first non-blank line is used; any later lines are ignored.
        Do While Not ecrReader.EndOfStream
            sValue = ecrReader.ReadLine()
            If sValue.Trim() <> "" Then Exit Do
        Loop
        If sValue = "" Then
            sMsg = gPOSID & " : 讀不到資料"
            WriteLog(sMsg)
            GoTo EndFunc
        End If
        ' 85 characters reach the end of ResponseCode (positions 82–85). A shorter line returns
        ' before any field is set, so the caller's ResponseCode keeps its old value.
        If Len(sValue) < 85 Then
            sMsg = gPOSID & " : 資料長度小於85"
            WriteLog(sMsg)
            GoTo EndFunc
        End If


        '        SVC output file
        '        08 CardType            2 
        '        11 TransAction         2
        '        ROC                   12
        '        CardNo                20      
        '        TransAmt              12        
        '        11 TransDate           6
        '        TransTime             6
        '        ApprovalNo            9
        '        RefNo                12
        '        ResponseCode          4
        '        TerminalID            8
        '        ReferenceNo          12
        '        StoreID              18
        '        Balance              10
        '        ID1                  10
        '        Amt1                 10
        '        ID2                  10
        '        Amt2                 10
        '        ID3                  10
        '        Amt3                 10
        '        ID4                  10
        '        Amt4                 10
        '        MerchantID           15
        '        flag                  1
        '        08 CheckNo             4
        '        flag                  2  
        '        CheckNo               5    

        puData.CardType = Mid(sValue, 1, 2)
        puData.TransType = Mid(sValue, 3, 2)
        puData.ROC = Trim(Mid(sValue, 5, 12))
        puData.CardNo = Trim(Mid(sValue, 17, 20))
        ' Two implied decimals: "000000015000" becomes 150.
        puData.TransAmt = ValFS(Mid(sValue, 37, 12)) / 100
        puData.TransDate = Mid(sValue, 49, 6)
        puData.TransTime = Mid(sValue, 55, 6)
        puData.ApprovalNO = Trim(Mid(sValue, 61, 9))
        puData.RefNo = Trim(Mid(sValue, 70, 12))
        puData.ResponseCode = Trim(Mid(sValue, 82, 4))
        puData.TerminalID = Trim(Mid(sValue, 86, 8))
        puData.ReferenceNo = Trim(Mid(sValue, 94, 12))
        puData.StoreID = Trim(Mid(sValue, 106, 18))
        puData.Balance = ValFS(Mid(sValue, 124, 10))
        puData.ID1 = Trim(Mid(sValue, 136, 10))
        puData.Amt1 = ValFS(Mid(sValue, 146, 10))
        puData.ID2 = Trim(Mid(sValue, 156, 10))
        puData.Amt2 = ValFS(Mid(sValue, 166, 10))
        puData.ID3 = Trim(Mid(sValue, 176, 10))
        puData.Amt3 = ValFS(Mid(sValue, 186, 10))
        puData.ID4 = Trim(Mid(sValue, 196, 10))
        puData.Amt4 = ValFS(Mid(sValue, 206, 10))
        puData.MerchantID = Trim(Mid(sValue, 216, 15))
        puData.flag = Trim(Mid(sValue, 231, 1))
        sTmp = Trim(Mid(sValue, 232, 4))
        puData.flag = Trim(Mid(sValue, 236, 2))
        sTmp = Trim(Mid(sValue, 238, 5))
        ' Kept whole so ProcSVC can log it if the VCardLog insert fails.
        puData.data = sValue

        '-------------------------------------------
        '          紅利, 優惠券 (Expand file)
        '----------------------------------------------

        If SVC_DIR = "" Then
            sFileName = "C:\ecr\ecr_expand.dat"
        Else
            sFileName = SVC_DIR & "\ecr_expand.dat"
        End If

        ' The expand file is optional. Without it, BalPoint, CouponTag and TxnPoint keep whatever
        ' values the caller's structure already held.
        If FileExists(sFileName) Then
            sValue = ""
            ecrReader_expand = New IO.StreamReader(sFileName, Encoding.Default)
            Do While Not ecrReader_expand.EndOfStream
                sValue = ecrReader_expand.ReadLine()
                If sValue.Trim() <> "" Then Exit Do
            Loop
            ' Layout: a two-digit block count, then for each block a 2-character ID, a 4-digit
            ' length and that many characters of data. With no non-blank line, sValue is empty and
            ' the count is 0.
            iTotalCount = Convert.ToInt32(ValFS(Mid(sValue, 1, 2)))
            sValue = Mid(sValue, 3)
            puData.CouponTag = ""
            For xIndex = 1 To iTotalCount

                sID = Mid(sValue, 1, 2)  ' 99: balance EAMT/balance point /Remark 40: 紅利 , 20: 優惠券
                sValue = Mid(sValue, 3)
                sLen = ValFS(Mid(sValue, 1, 4))
                sValue = Mid(sValue, 5)
                ' The block's own length is consumed even for unrecognised IDs, so the next block
                ' stays aligned. For example, "20" + "0036" + 36 characters takes 42 characters
                ' off sValue.
                sData = Mid(sValue, 1, sLen)
                sValue = Mid(sValue, sLen + 1)

                If sID = "99" Or sID = "40" Or sID = "20" Then
                    ' After the first two characters, the block holds 34-character entries. Each
                    ' entry has a 10-character ID at 1, a 2-character marker at 11, a 10-digit
                    ' amount with two implied decimals at 13, and a YYMMDD expiry at 29.
                    sData = Mid(sData, 3)  ' start from 02
                    ' Both totals are reset for every recognised block, so when several blocks
                    ' appear only the last one's sums remain.
                    puData.BalPoint = 0   'BB/BC 扣除,  EA 加回
                    puData.Balance = 0
                    Do While Len(sData) >= 34
                        sStr = Mid(sData, 1, 10)  'CouponID: 紅利 - 3200000000
                        cCouponAmt = ValFS(Mid(sData, 13, 10)) / 100
                        ' Only the "BB" marker makes the amount negative; every other marker adds
                        ' it.
                        If Mid(sData, 11, 2) = "BB" Then
                            cCouponAmt = cCouponAmt * -1
                        End If
                        If sStr = gvSVC_CardAmtID And sID = "99" Then
                            puData.Balance = puData.Balance + cCouponAmt
                        Else
                            If sID = "99" Then
                                ' Point entries add to BalPoint and skip the menu lookup and
                                ' coupon listing by jumping to Loop10.
                                If sStr = gvSVC_CouponID Or sStr = "3200000000" Then
                                    puData.BalPoint = puData.BalPoint + cCouponAmt
                                    GoTo Loop10
                                End If
                                ' Any other block-99 ID is treated as a coupon. Its name and price
                                ' come from the first menuitem row whose itemcode equals the ID or
                                ' whose remark starts with it; with no match, the name is blank
                                ' and the price 0.
                                vSQL = "Select itemName , price1 from menuitem "
                                vSQL = vSQL & " where itemcode = " & QuotStr(sStr, False)
                                vSQL = vSQL & " OR REMARK LIKE " & QuotStr(sStr & "%", False)
                                With FitsDB.goFC.Execute(vSQL, 0)
                                    If .EOF Then
                                        sName = ""
                                        cPrice = 0
                                    Else
                                        sName = !ItemName & ""
                                        cPrice = ValFS(!Price1 & "")
                                    End If
                                End With
                                sExpireDate = Mid(sData, 29, 6)
                                If sExpireDate = "000000" Then
                                    sExpireDate = ""
                                Else
                                    sExpireDate = "20" & LeftFS(sExpireDate, 2) & "/" & Mid(sExpireDate, 3, 2) & "/" & RightFS(sExpireDate, 2)

                                End If
                                ' For example, "ABC" + tab + name + tab + 50 + tab + 20 + tab +
                                ' "2025/12/31".
                                sCoupon = sStr & Chr(9) & sName & Chr(9) & cPrice & Chr(9) & cCouponAmt & Chr(9) & sExpireDate
                                puData.CouponTag = puData.CouponTag & "," & sCoupon
                            End If
                            ' In blocks 40 and 20, every entry overwrites TxnPoint, so the last
                            ' entry's amount wins. These entries never reach CouponTag.
                            If sID = "40" Or sID = "20" Then puData.TxnPoint = cCouponAmt
                        End If
Loop10:
                        ' Moves on to the next entry. A tail shorter than 34 characters ends the
                        ' loop and is ignored.
                        sData = Mid(sData, 35)
                    Loop
                End If
            Next
            ' Drops the leading comma left by the first append.
            If puData.CouponTag <> "" Then puData.CouponTag = Mid(puData.CouponTag, 2)
        End If
        ' Int rounds down, so 123.99 becomes 123 and -1.5 becomes -2.
        puData.Balance = Int(puData.Balance) 'edc 可能會傳回.99 等於破壞 TAB 欄位分隔會被程式忽略.

        If puData.TransType = "50" Then    '清機交易只回 response code
        Else
            Dim sBlank As String

            ' A card number made only of zeros, or an empty one (an empty string equals an empty
            ' string), counts as no card read.
            sBlank = New String("0"c, Len(puData.CardNo))
            If puData.CardNo = sBlank Then
                puData.CardNo = ""
                sMsg = gPOSID & " : 讀不到卡號"
                WriteLog(sMsg)
                GoTo EndFunc
            End If
        End If

        blnOK = True
EndFunc:
        ' Resume Next lets Close run on a reader that was never opened, such as when the expand
        ' file is absent or the function left early, without raising.
        On Error Resume Next
        ecrReader.Close()
        ecrReader_expand.Close()
        ReadSVCText = blnOK
        Exit Function
ErrHandle:
        ErrorProc("bmSVC_ReadSVCText")
        ' Logs the last line read, which may come from either file.
        WriteLog("READSVC: " & sValue)
        Resume EndFunc
    End Function

    ''' <summary>
    ''' Runs one terminal transaction end to end and returns True when the terminal approved it, or
    ''' on the 5095 code. On True it may also have written a VCardLog row, whose number goes into
    ''' puOut.VCardLog_RNo. Some response codes loop back to L140 to rerun ECR with the same
    ''' ecr_in.dat, which is written only once per call.
    ''' </summary>
    Public Function ProcSVC(puIn As UDT_SVC_InData,
                            ByRef puOut As UDT_SVC_OutData
                            ) As Boolean


        Dim i As Integer
        Dim blnOK As Boolean
        Dim sMsg As String
        Dim dcEDCRetryCount As Integer
        Dim oCardLog As New VCardLog

        On Error GoTo ErrHandle

        blnOK = False
        puOut.VCardLog_RNo = 0
        mvCouponID = puIn.CouponID


        DoEvents()
        dcEDCRetryCount = 0

        ' Ends any leftover ECR before the request file is rewritten, so the old process cannot
        ' read or write the exchange files in the middle of the swap.
        If IsProcessRunning("ECR") = True Then
            StartDoc("taskkill /F /IM ecr.EXE", 0)
            Pause(0.5)
            DoEvents()
        End If

        If WriteSVCText(puIn) = False Then
            sMsg = "Write SVC_in.dat失敗"
            frmMsg.ShowMsg(sMsg, "", False)
            WriteLog(gPOSID & ":Write SVC_in.dat失敗", gLogFile)
            GoTo EndFunc
        End If

L140:
        ' On a retry pass the previous ECR may still be running. The call gives up here rather
        ' than starting a second copy.
        If IsProcessRunning("ECR") = True Then
            sMsg = "ProcSVC:ECR還在執行."
            WriteLog(gPOSID & ":" & sMsg, gLogFile)
            WriteAPLog(App.EXEName, "SVC", sMsg, Nothing)
            GoTo EndFunc
        End If

        ' Deletes the old reply before starting ECR, so the polling below sees only this run's
        ' output.
        On Error Resume Next
        If SVC_DIR = "" Then
            Kill("C:\ecr\ecr_out.dat")
        Else
            Kill(SVC_DIR & "\ecr_out.dat")
        End If
        On Error GoTo ErrHandle
        If SVC_DIR = "" Then
            StartDoc("C:\ECR\ECR.EXE", 0)
        Else
            StartDoc(SVC_DIR & "\ECR.EXE", 0)
        End If
        ' 130 checks at 0.5 seconds each gives the 65-second limit.
        For i = 1 To 130   '執行 ECR 後等待最多65秒
            If CheckSVCOUT() = True Then Exit For
            Pause(0.5)
            DoEvents()
        Next

        ' If no reply came, the user is asked to swipe. Answering False aborts; answering True
        ' goes on to read, and that read fails if ECR still wrote nothing.
        If CheckSVCOUT() = False Then '還沒刷卡,要求刷卡
            If puIn.CardType = "10" And puIn.TransType = "12" Then '信用卡退貨
                sMsg = "請刷信用卡以進行退貨交易.調閱編號為:" & puIn.ROC
                sMsg = sMsg & vbCrLf & "!!確認連線作業完成後再按確定"
            ElseIf puIn.CardType = "82" And puIn.TransType = "71" Then '紅利點數抵扣
                sMsg = "紅利點數抵扣-請刷儲值卡取得授權. "
                sMsg = sMsg & vbCrLf & "!!確認連線作業完成後再按確定"
            Else
                sMsg = "請刷儲值卡取得授權. " & "" & "!!確認連線作業完成後再按確定"
            End If
            WriteLog(gPOSID & ":" & sMsg, gLogFile)
            WriteAPLog(App.EXEName, "SVC", sMsg, Nothing)
            If frmMsg.ShowMsg(sMsg, "", False) = False Then GoTo EndFunc
        End If


        ' On failure, ResponseCode may be blank or left from an earlier pass, because ReadSVCText
        ' can return before parsing.
        If ReadSVCText(puOut) = False Then
            sMsg = "EDC刷卡機資料讀取有問題,代碼[" & puOut.ResponseCode & "]"
            WriteLog(gPOSID & ":" & sMsg, gLogFile)
            WriteAPLog(App.EXEName, "SVC", sMsg, Nothing)
            frmMsg.ShowMsg(sMsg, "", False)
            GoTo EndFunc

        End If

        ' Any code starting with "00" counts as approved; only the other codes are dispatched
        ' below.
        If LeftFS(puOut.ResponseCode, 2) <> "00" Then
            Select Case puOut.ResponseCode
                Case "5095"      ' UOB 取消 
                    ' Returns True without writing VCardLog, so VCardLog_RNo stays 0.
                    GoTo L150
                Case "80GB"  '沒有開卡
                    sMsg = "此張卡片尚未經過開卡程序"
                    frmMsg.ShowMsg(sMsg, "", False)
                    WriteLog(gPOSID & ":" & sMsg & ",卡號:" & puOut.CardNo)
                    ' This case and the ones below that jump to L140 rerun ECR with no limit on
                    ' the number of rounds; only a different code ends the loop.
                    GoTo L140
                Case "81CD", "71CD", "61CD" '餘額不足
                    sMsg = puOut.ResponseCode & ":此張卡片餘額不足"
                    frmMsg.ShowMsg(sMsg, "", False)
                    WriteLog(gPOSID & ":" & sMsg & ",卡號:" & puOut.CardNo)
                    GoTo L140
                Case "EC22", "EC23", "EC24" ' 傳送到 EDC 失敗, 或是再送, 因為有可能回應過慢再來後可能 EDC 正回應之前的資料,所以只當錯誤, 不控 DB.
                    ' Counts the EC22–EC24 retries in this call. The count is what lets a later
                    ' EC05 retry instead of failing.
                    dcEDCRetryCount = dcEDCRetryCount + 1
                    sMsg = puOut.ResponseCode & ": 送出EDC重覆交易."
                    WriteLog(gPOSID & ":" & sMsg, gLogFile)
                    WriteAPLog(App.EXEName, "SVC", sMsg, Nothing)
                    Pause(1)
                    DoEvents()
                    sMsg = "等待卡機回應逾時,代碼[" & puOut.ResponseCode & "]" & vbCrLf
                    sMsg = sMsg & "交易可能成功，可能失敗(請檢視EDC顯示畫面或簽單是否列印以確認交易是否成功)" & vbCrLf & vbCrLf
                    sMsg = sMsg & "成功>>請按[確認]重新刷卡取得授權" & vbCrLf
                    sMsg = sMsg & "失敗>>請按[確認]重新發送交易"
                    frmMsg.ShowMsg(sMsg, "", False)
                    GoTo L140
                Case "EC05"
                    ' EC05 is retried only after at least one EC22–EC24 retry in this call; on a
                    ' first attempt it is a failure.
                    If dcEDCRetryCount > 0 Then  ' 未處理可以離開
                        sMsg = "卡機還在作業中,代碼[" & puOut.ResponseCode & "]" & vbCrLf
                        sMsg = sMsg & "請待完成作業後,再按[確認]"
                        frmMsg.ShowMsg(sMsg, "", False)
                        WriteLog(gPOSID & ":" & sMsg, gLogFile)
                        WriteAPLog(App.EXEName, "SVC", sMsg, Nothing)
                        DoEvents()
                        GoTo L140
                    Else
                        sMsg = gPOSID & " : EDC連線授權失敗:" & puOut.ResponseCode
                        WriteLog(sMsg, gLogFile)
                        WriteAPLog(App.EXEName, "SVC", sMsg, Nothing)
                        frmMsg.ShowMsg(sMsg, "", False)
                        GoTo EndFunc
                    End If
                Case Else
                    sMsg = gPOSID & " : EDC連線授權失敗:" & puOut.ResponseCode
                    WriteLog(sMsg, gLogFile)
                    frmMsg.ShowMsg(sMsg, "", False)
                    GoTo EndFunc
            End Select
        End If

        ' A clearing run (type 50) ends here with True and writes no VCardLog row.
        If puIn.TransType = "50" Then '清帳機
            WriteAPLog("BK0209", "SVC清機", "清機完成:" & puOut.ResponseCode, Nothing)
            blnOK = True
            GoTo EndFunc
        End If

        '------------------------------------------------------------------------------------------------------------
        '寫入VCardLog
        '日  期:	  TxnDate
        '時  間:	  AuthTime 
        '部  門:	  TxnDept
        '時段代號:	TxnPID
        '班別代號:	TxnSID
        '店  號:	  TxnShopID
        '袋  號:	  TxnBagID
        '收銀機號:	TxnPOSID
        '序號:		  RefPOSRNo
        '卡別代號:	CardTypeID
        '收銀員代號:TxnUID
        '銷售類別:	TxnType
        '卡  號:	  CardNo
        '金  額:	  TxnAmt
        '點  數:	  TxnPoint  
        '分次代號:	TxnCID
        '------------------------------------------------------------------------------------------------------------

        oCardLog.TxnType = puOut.TransType
        oCardLog.Remark = puOut.ROC
        ' For the three named SVC types: type 72 logs the earned points and the point balance.
        ' ItemType C1 logs the quantity as negative points with the point balance as the amount,
        ' so a quantity of 30 gives TxnPoint -30. Any other item logs the quantity as points with
        ' a zero amount.
        Select Case puIn.SVCType
            Case "SYSTEX", "VOLKS", "YNK"
                If puIn.TransType = "72" Then
                    oCardLog.TxnPoint = puOut.TxnPoint
                    oCardLog.TxnAmt = puOut.BalPoint
                Else
                    If puIn.ItemType = "C1" Then
                        oCardLog.TxnPoint = puIn.Quantity * -1
                        oCardLog.TxnAmt = puOut.BalPoint
                    Else
                        oCardLog.TxnAmt = 0
                        oCardLog.TxnPoint = puIn.Quantity
                    End If
                End If
            Case Else
                ' For other SVC types, a type 71 on card 82 logs only the quantity. Everything
                ' else logs the approved amount, plus the earned points for a type 72 on card 82.
                If puIn.CardType = "82" And puIn.TransType = "71" Then
                    oCardLog.TxnPoint = puIn.Quantity
                    oCardLog.TxnAmt = 0
                Else
                    oCardLog.TxnAmt = puOut.TransAmt
                    oCardLog.TxnPoint = 0
                    If puIn.CardType = "82" And puIn.TransType = "72" Then
                        ' Convert.ToInt64 on a Decimal rounds half to even, so 12.5 points are
                        ' logged as 12.
                        oCardLog.TxnPoint = System.Convert.ToInt64(puOut.TxnPoint)
                    End If
                End If
        End Select

        oCardLog.CardNo = puOut.CardNo
        oCardLog.POSID = gPOSID
        ' CheckNo comes only from the caller (DoSVCCard presets gPOSID). When it is blank, the POS
        ' ID is used instead.
        If Trim(puOut.CheckNo) <> "" Then
            oCardLog.RefCheckNo = puOut.CheckNo
        Else
            oCardLog.RefCheckNo = gPOSID
        End If
        oCardLog.TxnDate = gOPDate
        oCardLog.TxnDept = gStoreID

        oCardLog.UserID = gUserID

        ' A failed insert is only logged. The function still returns True, with VCardLog_RNo left
        ' at 0.
        If oCardLog.AddNew(FitsDB.goFC) = False Then
            sMsg = gPOSID & " : 寫入VCardLog失敗"
            WriteLog(sMsg, gLogFile)
            WriteLog(puOut.data, gLogFile)
        Else
            puOut.VCardLog_RNo = oCardLog.RNo
        End If


L150:
        ' Cleared on both the logged path and the 5095 path.
        gvSVCLastTxnFlag = ""

        blnOK = True

EndFunc:
        On Error Resume Next
        ' Resume Next above keeps errors from the assignment or exit from reaching ErrHandle
        ' again.
        ProcSVC = blnOK
        Exit Function
ErrHandle:
        ErrorProc("bmSVC_ProcSVC")
        Resume EndFunc

    End Function


    ''' <summary>
    ''' Returns True once ECR_Out.dat exists and its first non-blank line is not the placeholder
    ''' checked below. Every read error, including a failed FileCopy, ends in False, so the polling
    ''' loop in ProcSVC just tries again.
    ''' </summary>
    Public Function CheckSVCOUT()

        '檢查SVC是否有授權完成
        Dim SVC_Out As IO.StreamReader

        On Error GoTo ErrHandle

        CheckSVCOUT = False
        Dim FSVC As String
        Dim sFileName As String
        Dim sBuf As String
        Dim sCode As String
        Dim xStr As String

        If SVC_DIR = "" Then
            FSVC = "C:\ECR\ECR_Out.dat"
        Else
            FSVC = SVC_DIR & "\ECR_Out.dat"
        End If

        If FileExists(FSVC) = False Then GoTo EndFunc

        If SVC_DIR = "" Then
            sFileName = "C:\ECR\out.txt"
        Else
            sFileName = SVC_DIR & "\out.txt"
        End If

        ' Reads a copy in out.txt, so the StreamReader never holds ECR_Out.dat itself open.
        FileCopy(FSVC, sFileName)


        sBuf = ""
        SVC_Out = New IO.StreamReader(sFileName, Encoding.Default)
        Do While Not SVC_Out.EndOfStream
            sBuf = SVC_Out.ReadLine()
            If sBuf.Trim() <> "" Then Exit Do
        Loop

        SVC_Out.Close()
        If sBuf = "" Then GoTo EndFunc
        xStr = LeftFS(sBuf, 4)
        sCode = Mid(sBuf, 82, 4)
        ' A line starting "0000" with "****" in the response-code positions (82–85) counts as not
        ' finished yet.
        If xStr = "0000" And sCode = "****" Then GoTo EndFunc
        CheckSVCOUT = True
EndFunc:
        On Error Resume Next
        SVC_Out.Close()
        Exit Function
ErrHandle:
        ErrorProc("bmSVC_CheckSVCOUT")
        Resume EndFunc

    End Function

    ''' <summary>
    ''' Maps an item name to a card-82 transaction, fills the request and calls ProcSVC. It passes
    ''' the log record number and card number back through the ByRef parameters on the paths that
    ''' set them. Returns True only when a case reaches ProcOK, either by jumping there or by
    ''' falling out of the Select; cases that jump to EndFunc, and unknown names, return False.
    ''' </summary>
    Public Function DoSVCCard(ByVal pvItemName As String,
                              ByVal pdAmt As Decimal,
                              ByRef piLogRNo As Integer,
                              ByRef psTxnCardNo As String, 'add26
                              ByRef psTxnInfo As String) As Boolean
        On Error GoTo ErrHandle

        Dim blnOK As Boolean
        Dim dcQty As Decimal
        Dim dcAmt As Decimal
        Dim sQty As String
        Dim udtIn As UDT_SVC_InData
        Dim udtOut As UDT_SVC_OutData


        Dim sMsg As String
        Dim iQty As Integer
        Dim iBal As Integer

        blnOK = False
        sMsg = ""
        sQty = ""
        udtIn.CardType = "82"
        ' Preset because ReadSVCText never fills CheckNo; ProcSVC uses it for VCardLog.RefCheckNo.
        udtOut.CheckNo = gPOSID
        sMsg = "將進行卡機讀取作業, 請先確認卡片已放置在卡機上"
        frmMsg.ShowMsg(sMsg, "", False)

        Select Case pvItemName
            Case "儲值抵扣", "儲值點消費"
                udtIn.TransType = "81"
                udtIn.TransAmt = pdAmt
                udtIn.CouponID = "" '儲值卡額的 couponid = 0 5.28
                If ProcSVC(udtIn, udtOut) = False Then GoTo EndFunc
                piLogRNo = udtOut.VCardLog_RNo
                psTxnCardNo = udtOut.CardNo
                sMsg = "抵扣: " & udtIn.TransAmt & "完成"
                frmMsg.ShowMsg(sMsg, "", False)

            ' Sent as Quantity, which WriteSVCText writes only for types 71 and 61.
            Case "點數抵扣"
                udtIn.TransType = "71"
                udtIn.Quantity = pdAmt
                udtIn.CouponID = gvSVC_CouponID '紅利點數

                If ProcSVC(udtIn, udtOut) = False Then GoTo EndFunc
                piLogRNo = udtOut.VCardLog_RNo
                psTxnCardNo = udtOut.CardNo

                sMsg = "點數抵扣: " & udtIn.Quantity & "完成"
                sMsg = sMsg & vbCrLf & "點數餘額: " & udtOut.BalPoint
                frmMsg.ShowMsg(sMsg, "", False)

            Case "加值", "儲值卡加值", "信用加值"
                udtIn.TransType = "86"
                udtIn.TransAmt = pdAmt
                ' The credit top-up variant sends 87 instead of 86.
                If pvItemName = "信用加值" Then udtIn.TransType = "87"  ' 信用加值
                If ProcSVC(udtIn, udtOut) = False Then GoTo EndFunc
                piLogRNo = udtOut.VCardLog_RNo
                psTxnCardNo = udtOut.CardNo
            Case "餘額查詢", "查詢餘額"

                udtIn.TransType = "80"
                ' A balance query. Only failure is reported here; the balances stay in udtOut.
                udtIn.CouponID = "ALL" '儲值卡額的 couponid = 0 5.28

                If ProcSVC(udtIn, udtOut) = False Then
                    sMsg = "查詢餘額失敗"
                    frmMsg.ShowMsg(sMsg, "", False)
                    GoTo EndFunc
                End If

            ' Spreads one point deduction over several cards. Each round queries a card's points
            ' (type 80), deducts the smaller of its balance and the remaining need (type 71), and
            ' lowers the need. For example, with a need of 100 and a first card holding 60, it
            ' deducts 60 and 40 remain; a second card holding 80 then gives 40 and reaches ProcOK.
            Case "多卡兌換"
                dcAmt = pdAmt
                iQty = Convert.ToInt32(dcAmt)
                udtIn.TransType = "71"
                udtIn.Quantity = dcAmt
                udtIn.CouponID = gvSVC_CouponID '紅利點數
                ' Leaves only when the need reaches 0 (ProcOK), or when the user picks leaving or
                ' stop (EndFunc). piLogRNo ends up holding only the last successful card's log
                ' row.
                Do While True
                    udtIn.TransType = "80"
                    udtIn.CouponID = gvSVC_CouponID
                    sMsg = " 請刷卡進行兌換"
                    frmMsg.ShowMsg(sMsg, "", False)
                    If ProcSVC(udtIn, udtOut) = False Then
                        sMsg = "無法查詢該卡的剩餘點數,請換下一張"
                        sMsg = sMsg & vbCrLf & "代碼:" & udtOut.ResponseCode
                        If frmSure.ShowMsg(sMsg, "", True, "換別張卡", "離開兌換作業") = False Then GoTo EndFunc
                    Else
                        If udtOut.BalPoint = 0 Then
                            sMsg = "該卡的剩餘點數是零,請換下一張"
                            If frmSure.ShowMsg(sMsg, "", True, "換別張卡", "離開兌換作業") = False Then GoTo EndFunc
                        Else
                            sMsg = "該卡餘額為" & ValFS(udtOut.BalPoint & "") & "點"
                            frmMsg.ShowMsg(sMsg, "", False)
                            iBal = ValFS(udtOut.BalPoint)
                            ' Caps the deduction at what this card holds.
                            If iBal >= iQty Then
                                udtIn.Quantity = iQty
                            Else
                                udtIn.Quantity = iBal
                            End If
                            udtIn.TransType = "71"
                            udtIn.CouponID = gvSVC_CouponID
                            sMsg = "請等待卡機作業完成" & vbCrLf & "再按[確認]進行抵扣"

                            frmMsg.ShowMsg(sMsg, "", False)
                            If ProcSVC(udtIn, udtOut) = True Then
                                piLogRNo = udtOut.VCardLog_RNo
                                If iBal >= iQty Then
                                    iQty = 0
                                Else
                                    iQty = iQty - iBal
                                End If
                                If iQty > 0 Then
                                    sMsg = "己扣除" & iBal & "點"
                                    sMsg = sMsg & vbCrLf & "應兌換點數尚有" & iQty & "點"
                                    sMsg = sMsg & vbCrLf & "請放下一張卡"
                                    frmMsg.ShowMsg(sMsg, "", False)
                                Else
                                    GoTo ProcOK
                                End If
                            Else
                                sMsg = "兌換作業有問題,錯誤代碼:" & udtOut.ResponseCode
                                WriteLog(gPOSID & "_" & sMsg & ":" & udtOut.CardNo)
                                If frmSure.ShowMsg(sMsg, "", True, "重試", "不要兌換了") = False Then Exit Do
                            End If
                        End If
                    End If
                Loop
                GoTo EndFunc

            Case "點數兌換"
                dcAmt = pdAmt
                udtIn.TransType = "71"
                udtIn.Quantity = dcAmt
                udtIn.CouponID = gvSVC_CouponID '紅利點數
                If ProcSVC(udtIn, udtOut) = False Then
                    ' Codes ending in "CD" get a not-enough-points message; both paths return
                    ' False.
                    If RightFS(udtOut.ResponseCode, 2) = "CD" Then
                        sMsg = "點數不足, 無法兌換"
                        frmMsg.ShowMsg(sMsg, "", False)
                        GoTo EndFunc
                    End If
                    GoTo EndFunc
                End If
                piLogRNo = udtOut.VCardLog_RNo

                sMsg = "兌點: " & dcAmt & "完成"
                sMsg = sMsg & vbCrLf & "點數餘額: " & udtOut.BalPoint
                frmMsg.ShowMsg(sMsg, "", False)

            Case "點數積點"
                dcQty = pdAmt
                udtIn.TransType = "72"
                udtIn.Quantity = dcQty
                ' Sets both fields, but for type 72 WriteSVCText writes only the amount field, so
                ' the amount carries the value to the terminal.
                udtIn.TransAmt = dcQty
                If ProcSVC(udtIn, udtOut) = False Then GoTo EndFunc
                piLogRNo = udtOut.VCardLog_RNo
                sMsg = "積點: " & dcQty & "完成"
                sMsg = sMsg & vbCrLf & "點數餘額: " & udtOut.BalPoint
                frmMsg.ShowMsg(sMsg, "", False)
                GoTo EndFunc

            Case "優惠券使用" '優惠券'查一次
                udtIn.TransType = "61"
                If frmNumKey.ShowInput(sQty, "請輸入優惠券數量", "") = False Then GoTo EndFunc
                dcQty = ValFS(sQty)
                ' Cancelling the input or entering zero returns False without contacting the
                ' terminal.
                If ValFS(dcQty) = 0 Then GoTo EndFunc
                udtIn.Quantity = dcQty
                udtIn.CouponID = gvSVC_CouponID '紅利點數
                If ProcSVC(udtIn, udtOut) = False Then GoTo EndFunc
                piLogRNo = udtOut.VCardLog_RNo
                sMsg = "兌點: " & udtIn.Quantity & "完成"
                sMsg = sMsg & vbCrLf & "點數餘額: " & udtOut.BalPoint
                frmMsg.ShowMsg(sMsg, "", False)


                '-----------通用query balance of any card No -------------
            Case "無卡查詢餘額"
                udtIn.TransType = "90"
                udtIn.CouponID = "ALL"
                sMsg = "請輸入儲值卡卡號"
                If frmANumKey.ShowInput2(sQty, sMsg, "") = False Then GoTo EndFunc
                ' The whole card number goes in ROC; WriteSVCText splits it over the amount and
                ' ROC fields.
                udtIn.ROC = sQty
                ' Eight characters, padded to the 12-character date field by WriteSVCText.
                udtIn.TransDate = "99991231"
                ' The result is not checked; this case reaches ProcOK and returns True either way.
                If ProcSVC(udtIn, udtOut) = False Then
                End If

            Case "退貨", "沖正"
                udtIn.TransType = "82"
                sMsg = "請輸入調閱編號"
                ' The entered reference goes into ROC, which WriteSVCText puts in the 12-character
                ' ROC field.
                If frmANumKey.ShowInput2(udtIn.ROC, sMsg, "") = False Then GoTo EndFunc
                If ProcSVC(udtIn, udtOut) = False Then
                    GoTo EndFunc
                End If
                GoTo ProcOK

            Case "開卡"
                udtIn.TransType = "84"  ' open card
                If ProcSVC(udtIn, udtOut) = False Then
                    GoTo EndFunc
                End If
                GoTo ProcOK

            Case "取消"
                ' On success this case falls out of the Select into ProcOK.
                udtIn.TransType = "85"
                sMsg = "請輸入調閱編號"
                If frmANumKey.ShowInput2(udtIn.ROC, sMsg, "") = False Then GoTo EndFunc
                If ProcSVC(udtIn, udtOut) = False Then
                    GoTo EndFunc
                End If
            Case Else
                ' Unrecognised item names return False without contacting the terminal.
                GoTo EndFunc
        End Select
ProcOK:
        blnOK = True

EndFunc:
        On Error Resume Next
        DoSVCCard = blnOK
        Exit Function

ErrHandle:
        ErrorProc("bmSVC_DoSVCCard")
        Resume EndFunc

    End Function


End Module
