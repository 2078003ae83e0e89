' Writes identity, connection and printer settings into the program's stored settings and launches
' a BK executable. It also loads many parameters from goFC into module globals. StartBKProg saves
' the connection string, password, group and user before calling StartDoc. For BKPOS01.EXE it
' first copies the AP7 printer models into the BK3 KP section. initBK3 reads each parameter with
' goFC.GetParamValue, falls back to a default when the read fails, and upper-cases most of the
' values it reads. It writes OPDate, UseInvE and POSID back, and calls UpdDB last. Both methods
' send errors to ErrorProc and then Resume Next, so a failing statement is reported and the rest
' still runs.
Partial Module bmBK3

    Public Sub StartBKProg(psBKEXE As String, psExePath As String)
        ' When a statement fails, control jumps to ErrorHandler, which calls ErrorProc and resumes
        ' at the next statement. A failed SaveSetting therefore does not stop the launch.
        On Error GoTo ErrorHandler
        Call SaveSetting("SYS", "ID", "IDMENUCNTSTR", gIDMENUCNTSTR)
        Call SaveSetting("SYS", "ID", "APID", "BK")
        Call SaveSetting("ID_KIT", "ADOCntStr", "BK", gCntStr)
        Call SaveSetting("ID_KIT", "DBPWD", "BK", gDBPwd)

        '2008/03/12
        Call SaveSetting("SYS", "ID", "GrpID", gGrpID)
        Call SaveSetting("SYS", "ID", "UserID", gUserID)

        Dim sData As String
        ' UCase makes the name match in any letter case. Any other executable is started without
        ' the printer copy below.
        If UCase(psBKEXE) = "BKPOS01.EXE" Then
            '抓出AP7印單機種寫入KP機種
            '若AP7未設定印單機種, 但要使用POS01就印廚房單時, 會抓不到機種   2010/11/08
            '先抓出AP7設定之機種, 若第一次執行BKPOS01 再將設定傳給BK3 (BK3第一次進BK01時, 機種預設為空白)
            sData = GetSetting("AP7", "KP", "OrderPrinter", "")
            ' An empty AP7 OrderPrinter means there is nothing to copy, so the BK3 KP keys are
            ' left unchanged.
            If sData = "" Then
                'AP7未上傳時  抓不到機種
            Else
                ' PrintOrder is seeded only when it is empty, so an existing choice is kept.
                ' OPrinter, however, is overwritten from AP7 every time AP7 has a value.
                If GetSetting("BK3", "KP", "PrintOrder", "") = "" Then
                    Call SaveSetting("BK3", "KP", "PrintOrder", "TM-88S1")
                End If
                Call SaveSetting("BK3", "KP", "OPrinter", sData)
            End If
            sData = GetSetting("AP7", "KP", "BillPrinter", "")
            If sData = "" Then
                'AP7未上傳時  抓不到機種
            Else
                ' Works the same way as the order printer: PrintCheck is seeded only when empty,
                ' and CPrinter always takes the AP7 BillPrinter value.
                If GetSetting("BK3", "KP", "PrintCheck", "") = "" Then
                    Call SaveSetting("BK3", "KP", "PrintCheck", "TM-88S1")
                End If
                Call SaveSetting("BK3", "KP", "CPrinter", sData)
            End If

            sData = GetSetting("AP7", "KP", "OK_Printer", "")
            If sData = "" Then
                'AP7未上傳時  抓不到O2機種
            Else
                ' Unlike OPrinter and CPrinter, OPrinter2 is written only when BK3 has none, so an
                ' existing BK3 value wins over AP7.
                If GetSetting("BK3", "KP", "OPrinter2", "") = "" Then
                    Call SaveSetting("BK3", "KP", "OPrinter2", sData)
                End If
            End If
        End If
        '呼叫程式
        Call StartDoc(psExePath & "\" & psBKEXE, 1)
ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call ErrorProc("StartBKProg")
        Resume Next
    End Sub

    '屬性值初始化傳入
    Public Sub initBK3()
        Dim psShowMsg As String

        On Error GoTo ErrorHandler

        ' sv is a shared scratch buffer for numeric parameters. VIPPointRate and KPFontSize are
        ' read as text into it and then converted.
        Dim sv As String = ""
        ' GetParamValue returns False when the parameter cannot be read, and the global then gets
        ' a default. Where the False branch is empty, as for TableService, SingleSEQ, CustApp,
        ' ProdApp and InvE_D, the global keeps whatever it held before.
        If goFC.GetParamValue("VIPPointRate", sv) = False Then
            gdVIPPointRate = 0
        Else
            gdVIPPointRate = ValFS(sv)
        End If


        ' AP7CID must be read before AP7UpDir, because the default upload directory is built from
        ' it.
        If goFC.GetParamValue("AP7CID", gsAP7CID) = False Then
            gsAP7CID = ""
        End If

        If goFC.GetParamValue("AP7Host", gsAP7Host) = False Then
            gsAP7Host = "203.0.113.10"
        End If

        ' When AP7UpDir cannot be read, a directory is derived from gsAP7CID, or set empty when
        ' there is no CID. A value that was read is used unchanged.
        If goFC.GetParamValue("AP7UpDir", gsAP7UpDir) = False Then
            '2007/12/19
            If gsAP7CID = "" Then
                gsAP7UpDir = ""
            Else
                gsAP7UpDir = "/" & LeftFS(gsAP7CID, 2) & "/" & gsAP7CID
            End If
        End If
        ' An upload folder under the application path is created on every call if it is missing.
        If Not DirExists(App.Path & "\upload") Then System.IO.Directory.CreateDirectory(App.Path & "\upload")

        If goFC.GetParamValue("AP7Port", gsAP7Port) = False Then '2008/01/29  改為用FTP
            gsAP7Port = "3456"
        End If

        'AP7 中的設定
        If goFC.GetParamValue("TableService", gsTableService) <> True Then
            '錯誤處理
        Else
            gsTableService = UCase(gsTableService) 'SystemParameter 讀出Tablens要轉成大寫
        End If

        '屬性值初始化傳入   2005/02/18
        '測試顯示金額時使用,要反應在下罜Ｘ時點指令鍵後會顯示帳單內容!!
        If goFC.GetParamValue("CheckTblTime", gvCheckTblTime) = False Then
            gvCheckTblTime = ""
        Else
            gvCheckTblTime = UCase(gvCheckTblTime)
        End If

        '營業日
        If goFC.GetParamValue("OPDate", gOPDate) = False Then
            gOPDate = ""
        End If

        ' OPDate is replaced with today's date, formatted by gCalendar, when the read failed or
        ' the value is not a date. The new value is saved back and the user is told. gvNoByDate
        ' below takes characters 1–4, 6–7 and 9–10, so a "YYYY/MM/DD" date gives "YYYYMMDD". This
        ' relies on the date having separators at positions 5 and 8.
        If IsDate(gOPDate) = False Then
            gOPDate = FormatFS(Now(), gCalendar)
            psShowMsg = _T("營業日重設為: ", "") & gOPDate
            Call goFC.SetParamValue("OPDate", gOPDate) '\\2013/05/13 營業日異常時，寫入DB
            frmMsg.ShowMsg(psShowMsg, "", False)              '2011/04/06
        End If
        '設定 按算號碼時的NO
        gvNoByDate = Mid(gOPDate, 1, 4) & Mid(gOPDate, 6, 2) & Mid(gOPDate, 9, 2)
        '單號
        If goFC.GetParamValue("SingleSEQ", gsSingleSEQ) <> True Then
            '錯誤處理
        Else
            gsSingleSEQ = UCase(gsSingleSEQ) 'SystemParameter 讀出Tablens要轉成大寫
        End If

        '大Ｘ印帳單以那一個欄位排序   2004/03/03
        If goFC.GetParamValue("PrintCheckSort", gvPrintCheckSort) <> True Then
            gvPrintCheckSort = ""
        Else
            gvPrintCheckSort = UCase(gvPrintCheckSort)
        End If

        '2007/05/17   套用AP7AP02.INI的[SYS] InvNoPrintS2 設定
        '資料來源為 AP7 (屬性值初始化傳入)
        If goFC.GetParamValue("InvNoPrintS2", gvInvNoPrintS2) <> True Then
            gvInvNoPrintS2 = ""
        Else
            gvInvNoPrintS2 = UCase(gvInvNoPrintS2)
        End If

        '廚房印單字體大小 BK2 2006/02/17
        If goFC.GetParamValue("KPFontSize", sv) <> True Then
            gvKPFontSize = 14                   '預設 14
        Else
            gvKPFontSize = CInt(ValFS(sv))
        End If
        ' The font size is clamped to the range 5 to 30. For example, 40 or 0 both become 14,
        ' while 5 and 30 are kept.
        If gvKPFontSize < 5 Or gvKPFontSize > 30 Then gvKPFontSize = 14  '只能為 5~30 其他 為 14

        '顧客輸入卡號 (屬性傳入) 2010/03/20
        If goFC.GetParamValue("InputCardNo", gvInputCardNo) <> True Then
            gvInputCardNo = ""
        Else
            gvInputCardNo = UCase(gvInputCardNo)
        End If
        '顧客輸入卡別 (屬性傳入) 2010/04/09
        If goFC.GetParamValue("InputCardType", gvInputCardType) <> True Then
            gvInputCardType = ""
        Else
            gvInputCardType = UCase(gvInputCardType)
        End If
        '依所輸入的號碼  找尋顧客資料 會員卡號 or 電話 or 手機
        If goFC.GetParamValue("CustCheckType", gvCustCheckType) <> True Then
            gvCustCheckType = ""
        Else
            gvCustCheckType = UCase(gvCustCheckType)
        End If

        '選完餐別後, 兩個按鈕之顯示
        If goFC.GetParamValue("CustApp", gvCustApp) <> True Then
            '錯誤處理
        Else
            gvCustApp = UCase(gvCustApp)
        End If

        '2006/10/11 通常是Product code的長度為8
        '要與POS01的修改機種  修改長度 一樣!
        If goFC.GetParamValue("ProdApp", gvProdAPP) <> True Then
            '錯誤處理
        Else
            gvProdAPP = UCase(gvProdAPP)
        End If
        'StoreID
        If goFC.GetParamValue("StoreID", gStoreID) <> True Then
            gStoreID = ""
        End If

        'LoginCheck        2012/11/09 調整
        If goFC.GetParamValue("LoginCheck", gsLoginCheck) <> True Then
            gsLoginCheck = ""
        Else
            gsLoginCheck = UCase(gsLoginCheck)
        End If

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'BK3中 CasherNeedCard 表示是否於BK3 Supervisor Password , Service No 畫面 要以刷卡輸入 , N : 為一般輸入不須刷卡, Y: 刷卡輸入
        'CasherNeedCard  2012/10/20
        If goFC.GetParamValue("CasherNeedCard", gsCasherNeedCard) <> True Then
            gsCasherNeedCard = ""
        Else
            gsCasherNeedCard = UCase(gsCasherNeedCard)
        End If

        'ServiceNoCheck    2013/01/22 調整
        If goFC.GetParamValue("ServiceNoCheck", gsServiceNoCheck) <> True Then
            gsServiceNoCheck = ""
        Else
            gsServiceNoCheck = UCase(gsServiceNoCheck)
        End If

        'ServiceNoReturn   2013/02/07 調整
        If goFC.GetParamValue("ServiceNoReturn", gsServiceNoReturn) <> True Then
            gsServiceNoReturn = ""
        Else
            gsServiceNoReturn = UCase(gsServiceNoReturn)
        End If

        'ReturnPassword  2005/01/04
        If goFC.GetParamValue("ReturnPassword", gvReturnPassword) <> True Then
            gvReturnPassword = ""
        End If
        'CashDrawerPassword  2005/02/14
        If goFC.GetParamValue("CashDrawerPassword", gvCashDrawerPassword) <> True Then
            gvCashDrawerPassword = ""
        End If


        'CalcCashDrawerAmt BK3 2005/03/05
        If goFC.GetParamValue("CalcCashDrawerAmt", gvCalcCashDrawerAmt) <> True Then
            gvCalcCashDrawerAmt = ""
        Else
            gvCalcCashDrawerAmt = UCase(gvCalcCashDrawerAmt)
        End If

        '金額計算方式 2005/02/04
        If goFC.GetParamValue("CalAmtMode", gvCalAmtMode) <> True Then
            ' CalAmtMode defaults to "1" rather than empty. A value that is read is not
            ' upper-cased.
            gvCalAmtMode = "1"     '2007/08/20   避免 沒有值時 不印任何金額在單據上面
        End If
        'Input Cust Count       2006/06/04
        If goFC.GetParamValue("InputCustCount", gsInputCustCount) <> True Then
            gsInputCustCount = ""
        Else
            ' No UCase is applied here. "N" and "1" become empty and "Y" becomes "2". Any other
            ' value, including lowercase "y", is kept as read.
            If gsInputCustCount = "N" Then gsInputCustCount = ""
            If gsInputCustCount = "1" Then gsInputCustCount = ""
            If gsInputCustCount = "Y" Then gsInputCustCount = "2"
        End If
        '-------------------------------------------------------------------------------------------------------------
        '2013/06/07
        '原先iFone 透Store識別連接機台時與SCS ==> WS01   2013/06/20 暫存於 AP7
        gPOSID = GetSetting("BK3", "SYS", "POSID")
        ' BK3's POSID wins if it is set, and it is copied to AP7. Otherwise AP7's value is copied
        ' into BK3. If neither is set, "WS01" is written to both. Afterwards both sections hold
        ' the same POSID.
        If gPOSID = "" Then
            gPOSID = GetSetting("AP7", "SYS", "POSID") '     2013/06/06
            If gPOSID = "" Then
                gPOSID = "WS01"
                Call SaveSetting("AP7", "SYS", "POSID", gPOSID)
                Call SaveSetting("BK3", "SYS", "POSID", gPOSID)
            Else
                Call SaveSetting("BK3", "SYS", "POSID", gPOSID)
            End If
        Else
            Call SaveSetting("AP7", "SYS", "POSID", gPOSID)
        End If

        'CDType CDPort  2013/07/08  配合客顯切換所設定
        gvCDType = Trim(GetSetting("AP7", "CD", "CDtype"))
        gvCDPort = Trim(GetSetting("AP7", "CD", "CDport"))
        '2013/09/27 AP7 設定為 ScreenFS , BK3卻沒有設定
        If gvCDType = "SCREEN" Then gvCDPort = "SCREEN"
        If gvCDType = "SCREENFS" Then gvCDPort = "SCREENFS"
        If gvCDType = "SCREEN2" Then gvCDPort = "SCREEN2"
        If gvCDPort = "" Then gvCDType = ""
        If gvCDType = "" Then gvCDPort = ""

        'InvE              2014/03/05 新支援
        gvInvE = UCase(GetSetting("BK3", "SYS", "InvE"))
        ' Create_InvE runs only for "Y" or "ML". Other non-empty values still count as set in the
        ' UseInvE check below.
        If gvInvE = "Y" Or gvInvE = "ML" Then Create_InvE()   '電子發票

        '是否使用電子發票機收銀機   2013/07/20
        If goFC.GetParamValue("UseInvE", gvUseInvE) <> True Then
            gvUseInvE = ""      '不使用 (NULL時亦直接顯示電子發票)
        Else
            gvUseInvE = UCase(gvUseInvE)
        End If
        '2013/07/22  發票寫入預設為 Y
        If gvInvE <> "" Then        '有設定電子發票機
            ' Any non-empty InvE forces UseInvE to "Y" in both the parameter store and the global,
            ' overriding a stored "N".
            If gvUseInvE <> "Y" Then  '未設定時 自動設定
                Call goFC.SetParamValue("UseInvE", "Y")
                gvUseInvE = "Y"
            End If
        End If

        '2013/08/09   (0 : 不印B2B發票 要<空白>, 1 :印四聯式 ,  2 : 印三聯式)
        If goFC.GetParamValue("InvE_D", gvInvE_D) <> True Then
        Else
            ' Only a successful read is upper-cased. A failed read leaves gvInvE_D unchanged, with
            ' no default.
            gvInvE_D = UCase(gvInvE_D)
        End If
        '2014/07/08  AP7 set before upload invoice (https)
        If goFC.GetParamValue("ConvUTF8", gvConvUTF8) <> True Then
            ' ConvUTF8 defaults to "N" when it cannot be read.
            gvConvUTF8 = "N"
        Else
            gvConvUTF8 = UCase(gvConvUTF8)
        End If
        '-------------------------------------------------------------------------------------------------------------

        '2006/09/27 餐飲連鎖Key
        If goFC.GetParamValue("BatchKey", gsBatchKey) <> True Then
            gsBatchKey = ""
        End If

        '熱感印表機IC接線流向
        If goFC.GetParamValue("ICType", gvICType) <> True Then
            gvICType = ""
        Else
            gvICType = UCase(gvICType)
        End If

        '2013/09/27
        'BK3 只要有使用就可(AP7)    (AP7所有門市都為Start)
        If goFC.GetParamValue("UseBKPOS01", gsUseBKPOS01) <> True Then
            gsUseBKPOS01 = ""
        Else
            gsUseBKPOS01 = UCase(gsUseBKPOS01)
        End If
        '2013/09/23
        'BK3 中 KPDelay 表示是否於KP機延後顯示建單金額    (AP7所有門市都為Start)
        If goFC.GetParamValue("KPDelay", gsKPDelay) <> True Then
            gsKPDelay = ""
        Else
            gsKPDelay = UCase(gsKPDelay)
        End If


        '\\AP7.exe StartPOS
        If GetSetting("AP7", "AP03", "StartPOS") = "Y" Then
            ' gsStartPOS is only ever set to "Y" here. Any other AP7 value leaves its previous
            ' content in place.
            gsStartPOS = "Y"
        End If

        ' UpdDB is called after all parameters are loaded. Because of Resume Next, it still runs
        ' if an earlier step raised an error.
        Call UpdDB()
        '是否使用 Caption.txt 檔進行抓取
        If FileExists(App.Path & "\Caption.txt") = True Then
            ' The flag is recomputed on each call from whether Caption.txt exists in the
            ' application folder.
            gbUseCaptionFile = True
        Else
            gbUseCaptionFile = False
        End If

ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call ErrorProc("initBK3")
        ' As in StartBKProg, the error is reported and execution continues with the next statement
        ' of initBK3.
        Resume Next
    End Sub

End Module
