Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Loads every print setting the form uses into its fields. Each setting comes from
    ''' goFC.GetParamValue or from the registry through GetSetting. It then sets up the vsp page
    ''' layout and loads the logo picture. Any runtime error along the way jumps to ErrorHandler, so
    ''' the settings after the failing statement keep whatever values they held before the call.
    ''' </summary>
    Public Sub initForm()
        Dim inputStr As String
        ' Any error, such as CInt overflowing on a huge numeric parameter, leaves the rest of the
        ' method unrun and goes through ErrorProc.
        On Error GoTo ErrorHandler
        
        Call initCaption(Me)
        ' inputStr is a shared scratch buffer for parameters that are converted before storing:
        ' the QR remark, font sizes, margins and X offset. It is only read after a lookup that
        ' succeeded, or right after GetSetting assigns it.
        inputStr = ""

        ' These three layout values are fixed here and not read from any parameter.
        mvYLT = 100
        mvWidth = 3680
        mvHeight = 8000

        ' Common pattern: when GetParamValue returns False the field gets a fallback, and when it
        ' returns True the text is upper-cased, so "y" and "Y" end up stored the same way.
        If Not goFC.GetParamValue("PrintOrderFontBold", mvPrintOrderFontBold) Then
            mvPrintOrderFontBold = ""
        Else
            mvPrintOrderFontBold = UCase(mvPrintOrderFontBold)
        End If

        '如是: 會列印桌號合併品項內容, 印房號請設定 N
        ' 多台機器連網路列印(桌號),僅限印內容不合併,不印房號, [商品結帳單]格式
        If Not goFC.GetParamValue("PrintSlipNoT", msPrintSlipNoT) Then
            msPrintSlipNoT = ""
        Else
            msPrintSlipNoT = UCase(msPrintSlipNoT)
        End If

        ' The QR code value keeps its case as entered, since it is not passed through UCase.
        If Not goFC.GetParamValue("SCLinkQRCode", mvSCLinkQRCode) Then
            mvSCLinkQRCode = ""
        End If

        ' The remark arrives through inputStr and is copied as is, with no upper-casing.
        If Not goFC.GetParamValue("OpenQRCodeRemark", inputStr) Then
            msOpenQRCodeRemark = ""
        Else
            msOpenQRCodeRemark = inputStr
        End If

        If Not goFC.GetParamValue("PrintKListTotal", msPrintKListTotal) Then
            msPrintKListTotal = "N"
        Else
            msPrintKListTotal = UCase(msPrintKListTotal)
        End If

        If Not goFC.GetParamValue("PrintCheckDeductPay", msPrintCheckDeductPay) Then
            msPrintCheckDeductPay = "N"
        Else
            msPrintCheckDeductPay = UCase(msPrintCheckDeductPay)
        End If

        If Not goFC.GetParamValue("PrintCheckGroupND", msPrintCheckGroupND) Then
            msPrintCheckGroupND = ""
        Else
            msPrintCheckGroupND = UCase(msPrintCheckGroupND)
        End If

        If Not goFC.GetParamValue("PrintCheckServiceCap", mvPrintCheckServiceCap) Then
            mvPrintCheckServiceCap = ""
        Else
            mvPrintCheckServiceCap = UCase(mvPrintCheckServiceCap)
        End If
        ' This also catches a parameter that exists but is blank, so a blank PrintCheckServiceCap
        ' still ends up with the default caption.
        If mvPrintCheckServiceCap = "" Then
            mvPrintCheckServiceCap = _T("服務費")
        End If

        If Not goFC.GetParamValue("PrintOrderOpenCode", msPrintOrderOpenCode) Then
            msPrintOrderOpenCode = "N"
        Else
            msPrintOrderOpenCode = UCase(msPrintOrderOpenCode)
        End If

        If Not goFC.GetParamValue("PrintOrderOpenItem", mvPrintOrderOpenItem) Then
            mvPrintOrderOpenItem = ""
        Else
            mvPrintOrderOpenItem = UCase(mvPrintOrderOpenItem)
        End If

        If Not goFC.GetParamValue("MPOQRCodeSkipTO", mvMPOQRCodeSkipTO) Then
            mvMPOQRCodeSkipTO = ""
        Else
            mvMPOQRCodeSkipTO = UCase(mvMPOQRCodeSkipTO)
        End If

        If Not goFC.GetParamValue("PrintCheckSort", msPrintCheckSort) Then
            msPrintCheckSort = "N"
        Else
            msPrintCheckSort = UCase(msPrintCheckSort)
        End If

        'K單不顯示數量/金額
        If Not goFC.GetParamValue("PrintOrderNoAmt", msPrintOrderNoAmt) Then
            msPrintOrderNoAmt = "N"
        Else
            msPrintOrderNoAmt = UCase(msPrintOrderNoAmt)
        End If

        'K單印計總 	Y/N(default N)
        If Not goFC.GetParamValue("PrintOrderTotal", msPrintOrderTotal) Then
            msPrintOrderTotal = "N"
        Else
            msPrintOrderTotal = UCase(msPrintOrderTotal)
        End If

        'K單印服務費 Y/N(default N)
        If Not goFC.GetParamValue("PrintOrderSVC", msPrintOrderSVC) Then
            msPrintOrderSVC = "N"
        Else
            msPrintOrderSVC = UCase(msPrintOrderSVC)
        End If

        'K單(Log)印套菜桌號	Y/N(default N)
        If Not goFC.GetParamValue("PrintOrderTableAgain", msPrintOrderTableAgain) Then
            msPrintOrderTableAgain = "N"
        Else
            msPrintOrderTableAgain = UCase(msPrintOrderTableAgain)
        End If

        'P單跳行 Y/N(default N)
        If Not goFC.GetParamValue("PrintCheckSkip", msPrintCheckSkip) Then
            msPrintCheckSkip = "N"
        Else
            msPrintCheckSkip = UCase(msPrintCheckSkip)
        End If

        'Kitchen List備註 - 全品
        If Not goFC.GetParamValue("KListRemark", mvKListRemark) Then
            mvKListRemark = ""
        End If

        ' The test is inverted compared with the other blocks, but the result is the same:
        ' upper-case on success, empty string otherwise.
        If goFC.GetParamValue("KPAddTblName", mvKPAddTblName) Then
            mvKPAddTblName = UCase(mvKPAddTblName)
        Else
            mvKPAddTblName = ""
        End If

        '20081126
        If Not goFC.GetParamValue("PrintOrderNoCustID", mvPrintOrderNoCustID) Then
            mvPrintOrderNoCustID = ""
        Else
            mvPrintOrderNoCustID = UCase(mvPrintOrderNoCustID)
        End If
        '發票日期或結帳時間	/結帳時間
        If Not goFC.GetParamValue("InvPrintPoint", mvInvPrintPoint) Then
            mvInvPrintPoint = ""
        Else
            mvInvPrintPoint = UCase(mvInvPrintPoint)
        End If
        'KP單是否按類別來排序／否則就按照系統顯示品號的方式排序  2008/08/21
        If goFC.GetParamValue("KPSortByType", mvSortByType) Then
            mvSortByType = UCase(mvSortByType)
        End If

        If Not goFC.GetParamValue("PrintTakeOutNo", mvPrintTakeOutNo) Then
            mvPrintTakeOutNo = "N"
        Else
            mvPrintTakeOutNo = UCase(mvPrintTakeOutNo)
        End If
        ' 20110121
        If Not goFC.GetParamValue("PrintCheckLogo", mvPrintCheckLogo) Then
            mvPrintCheckLogo = "N"
        Else
            mvPrintCheckLogo = UCase(mvPrintCheckLogo)
        End If
        If Not goFC.GetParamValue("PrintOrderLogo", mvPrintOrderLogo) Then
            mvPrintOrderLogo = "N"
        Else
            mvPrintOrderLogo = UCase(mvPrintOrderLogo)
        End If

        ' The logo file name is resolved into the DAT folder beside the parent of App.Path. The
        ' picture is loaded only when that file exists; otherwise picLogo keeps its current image.
        gLogoFile = App.Path + "\..\DAT\" + gLogoFile
        If FileExists(gLogoFile) Then
            picLogo.Image = LoadImageFromFile(gLogoFile)
        End If

        '不印免費項
        If Not goFC.GetParamValue("PrintCheckNoFreeAmt", mvPrintCheckNoFreeAmt) Then
            mvPrintCheckNoFreeAmt = "N"
        Else
            mvPrintCheckNoFreeAmt = UCase(mvPrintCheckNoFreeAmt)
        End If

        '免費項目不算在單頭總計要退
        If Not goFC.GetParamValue("PrintCheckFreeTotal", mvPrintCheckFreeTotal) Then
            mvPrintCheckFreeTotal = "N"
        Else
            mvPrintCheckFreeTotal = UCase(mvPrintCheckFreeTotal)
        End If

        '小計非套菜之明細
        If Not goFC.GetParamValue("PrintCheckNTAmt", mvPrintCheckNTAmt) Then
            mvPrintCheckNTAmt = "N"
        Else
            mvPrintCheckNTAmt = UCase(mvPrintCheckNTAmt)
        End If

        '是否印條碼
        If Not goFC.GetParamValue("PrintCheckBarCode", mvPrintCheckBarCode) Then
            mvPrintCheckBarCode = ""
        Else
            mvPrintCheckBarCode = UCase(mvPrintCheckBarCode)
        End If

        'Y/ N, default N(P單不印 table name)
        If Not goFC.GetParamValue("PrintCheckNoTblName", mvPrintCheckNoTblName) Then
            mvPrintCheckNoTblName = "N"
        Else
            mvPrintCheckNoTblName = UCase(mvPrintCheckNoTblName)
        End If

        'Y/ N, default N(P單不印/PK單不印 Check No/訂 單頭號)
        If Not goFC.GetParamValue("PrintCheckNoCheckNo", mvPrintCheckNoCheckNo) Then
            mvPrintCheckNoCheckNo = "N"
        Else
            mvPrintCheckNoCheckNo = UCase(mvPrintCheckNoCheckNo)
        End If

        If Not goFC.GetParamValue("PrintOrderAddBox", mvPrintOrderAddBox) Then
            mvPrintOrderAddBox = ""
        Else
            mvPrintOrderAddBox = UCase(mvPrintOrderAddBox)
        End If

        ' Four font sizes follow the same scheme: defaults of 13/17 for check and 13/15 for order
        ' when the parameter is absent, otherwise the numeric text is converted with ValFS and
        ' CInt.
        If Not goFC.GetParamValue("PrintCheckFontSize", inputStr) Then
            miPrintCheckFontSize = 13
        Else
            miPrintCheckFontSize = CInt(ValFS(inputStr))
        End If
        If Not goFC.GetParamValue("PrintCheckFontSizeH", inputStr) Then
            miPrintCheckFontSizeH = 17
        Else
            miPrintCheckFontSizeH = CInt(ValFS(inputStr))
        End If
        If Not goFC.GetParamValue("PrintOrderFontSize", inputStr) Then
            miPrintOrderFontSize = 13
        Else
            miPrintOrderFontSize = CInt(ValFS(inputStr))
        End If
        If Not goFC.GetParamValue("PrintOrderFontSizeH", inputStr) Then
            miPrintOrderFontSizeH = 15
        Else
            miPrintOrderFontSizeH = CInt(ValFS(inputStr))
        End If

        '項與項間加分隔線
        If Not goFC.GetParamValue("PrintOrderAddLine", mvPrintOrderAddLine) Then
            mvPrintOrderAddLine = "N"
        Else
            mvPrintOrderAddLine = UCase(mvPrintOrderAddLine)
        End If
        'K單不印時間	Y/N(default N)
        If Not goFC.GetParamValue("PrintOrderNoTime", mvPrintOrderNoTime) Then
            mvPrintOrderNoTime = "N"
        Else
            mvPrintOrderNoTime = UCase(mvPrintOrderNoTime)
        End If

        ' 20090904
        '是否印發票單
        If Not goFC.GetParamValue("PrintCheckINV", mvPrintCheckINV) Then
            mvPrintCheckINV = "N"
        Else
            ' These later flags are trimmed before upper-casing, so " y " becomes "Y". Earlier
            ' flags are only upper-cased, so " Y" stays " Y" there.
            mvPrintCheckINV = UCase(Trim(mvPrintCheckINV))
        End If
        '是否印英文品名'2020/08/19 add
        If Not goFC.GetParamValue("PrintCheckENG", mvPrintCheckENG) Then
            mvPrintCheckENG = "N"
        Else
            mvPrintCheckENG = UCase(Trim(mvPrintCheckENG))
        End If
        'KP是否打印順序號
        If Not goFC.GetParamValue("PrintNoSeqNo", msPrintNoSeqNo) Then
            msPrintNoSeqNo = "N"
        Else
            msPrintNoSeqNo = UCase(Trim(msPrintNoSeqNo))
        End If
        '品項售罄 kitchen list 顯示訊息
        If Not goFC.GetParamValue("KPAlertQty", msKPAlertQty) Then
            msKPAlertQty = "N"
        Else
            msKPAlertQty = UCase(Trim(msKPAlertQty))
        End If
        'KP是否印ESC/POS'20071009
        If Not goFC.GetParamValue("KPPrintESC", mvKPPrintESC) Then
            mvKPPrintESC = "N"
        Else
            mvKPPrintESC = UCase(mvKPPrintESC)
        End If
        'KP單不印桌號'20071205
        If Not goFC.GetParamValue("KPNoTakeOut", mvKPNoTakeOut) Then
            mvKPNoTakeOut = "N"
        Else
            mvKPNoTakeOut = UCase(mvKPNoTakeOut)
        End If
        'KP不印餐單備註
        If Not goFC.GetParamValue("KPPrintMenuRemark", mvKPPrintMenuRemark) Then
            mvKPPrintMenuRemark = "N"
        Else
            mvKPPrintMenuRemark = UCase(mvKPPrintMenuRemark)
        End If
        '修改品項的印表機顯示紅色 added on 20071128
        If Not goFC.GetParamValue("KPChangeItemRed", mvKPChangeItemRed) Then
            mvKPChangeItemRed = "N"
        Else
            mvKPChangeItemRed = UCase(mvKPChangeItemRed)
        End If

        '20131119 是否要印顧客代號/姓在KPORDER.
        If GetSetting("BK3", "KP", "chkPrintKPortCust") = "Y" Then
            mvChkPrintKPortCust = "Y"
        Else
            mvChkPrintKPortCust = "N"
        End If

        '20131118 KP TopMargin
        inputStr = GetSetting("BK3", "KP", "lblKPortTopMargin")
        miKPortTopMargin = CInt(ValFS(inputStr))

        If Not goFC.GetParamValue("KPListTopMargin", inputStr) Then
            miKPListTopMargin = 0
        Else
            miKPListTopMargin = CInt(ValFS(inputStr))
        End If

        ' This registry value is stored raw, neither trimmed nor upper-cased, unlike
        ' mvChkNoDeductDetail below.
        mvChkPrintCheck455Cut = GetSetting("AP7", "KP", "chkPrintCheck455Cut")
        '20131208
        mvChkNoServType = GetSetting("AP7", "KP", "NoServType")

        '自訂點餐單排序.20140425
        If Not goFC.GetParamValue("PrintOrderSort", mvChkOrderSort) Then
            mvChkOrderSort = ""
        Else
            mvChkOrderSort = UCase(mvChkOrderSort)
        End If

        'K單不可點餐品項gc-275
        If Not goFC.GetParamValue("PrintOrderNoS2A1", msPrintOrderNoS2A1) Then
            msPrintOrderNoS2A1 = ""
        Else
            msPrintOrderNoS2A1 = UCase(msPrintOrderNoS2A1)
        End If

        'K單備註 GC-838
        If Not goFC.GetParamValue("PrintOrderNoRemark", msPrintOrderNoRemark) Then
            msPrintOrderNoRemark = ""
        Else
            msPrintOrderNoRemark = UCase(msPrintOrderNoRemark)
        End If

        '允許印Pack單(無法選擇打包位置) KP/Kitchen/DS
        If Not goFC.GetParamValue("PrintPackDS", msPrintPackDS) Then
            ' On success the value keeps its original case; only a missing parameter is normalised
            ' to "N".
            msPrintPackDS = "N"
        End If

        mvChkPrintKPremark = GetSetting("AP7", "KP", "chkPrintKPremark")

        '20140409. 
        mvChkNoDeductDetail = GetSetting("AP7", "KP", "chkNoDeductDetail")
        ' Upper-cased after reading, so a registry value of "y" matches "Y".
        mvChkNoDeductDetail = UCase(mvChkNoDeductDetail)

        'P單備註列印在單身
        If Not goFC.GetParamValue("PrintCheckHRemark", msPrintCheckHRemark) Then
            msPrintCheckHRemark = "N"
        Else
            msPrintCheckHRemark = UCase(msPrintCheckHRemark)
        End If
        'P單順序跟著出單列印品項備註
        If Not goFC.GetParamValue("PrintCheckItemRemark", msPrintCheckItemRemark) Then
            msPrintCheckItemRemark = "N"
        Else
            msPrintCheckItemRemark = UCase(msPrintCheckItemRemark)
        End If

        'Pack單備註
        If Not goFC.GetParamValue("PrintPackRemark1", mvPrintPackRemark1) Then
            mvPrintPackRemark1 = ""
        End If

        If Not goFC.GetParamValue("PrintPackRemark2", mvPrintPackRemark2) Then
            mvPrintPackRemark2 = ""
        End If

        'Slip備註
        If Not goFC.GetParamValue("SlipRemark", mvSlipRemark) Then
            mvSlipRemark = ""
        End If
        If Not goFC.GetParamValue("SlipRemark1", mvSlipRemark1) Then
            mvSlipRemark1 = ""
        End If
        If Not goFC.GetParamValue("SlipRemark2", mvSlipRemark2) Then
            mvSlipRemark2 = ""
        End If
        If Not goFC.GetParamValue("SlipRemark3", mvSlipRemark3) Then
            mvSlipRemark3 = ""
        End If
        If Not goFC.GetParamValue("SlipRemark4", mvSlipRemark4) Then
            mvSlipRemark4 = ""
        End If

        'P單上TOP margin
        mvTopMarginOrder = 0

        mvChkLPTRemarkDW = GetSetting("AP7", "KP", "chkLPTRemarkDW")

        '20140820 混合型態-ServiceCap
        mvTaxCap = GetSetting("AP7", "KP", "TaxCap")
        ' An empty or missing registry entry is replaced by the built-in caption text.
        If mvTaxCap = "" Then mvTaxCap = "代小加計" 'AP v5.2.3

        '2017/1/5 AP v5.2.3
        If Not goFC.GetParamValue("CalcService", mvCalcService) Then
            mvCalcService = "N"
        Else
            mvCalcService = UCase(mvCalcService)
        End If
        If Not goFC.GetParamValue("Servicerate", mvServiceRate) Then
            ' The rate is kept as text, "10%" when missing, and is neither parsed nor upper-cased
            ' here.
            mvServiceRate = "10%"
        End If

        'Vip名單(清單)是要印LC且有數字的名稱
        If Not goFC.GetParamValue("PrintCheckVipName", msPrintCheckVipName) Then
            msPrintCheckVipName = ""
        Else
            msPrintCheckVipName = UCase(msPrintCheckVipName)
        End If

        If Not goFC.GetParamValue("PrintCheckInvNo", msPrintCheckInvNo) Then
            msPrintCheckInvNo = "N"
        Else
            msPrintCheckInvNo = UCase(msPrintCheckInvNo)
        End If
        If Not goFC.GetParamValue("PrintOrderListAll", msPrintOrderListAll) Then
            msPrintOrderListAll = ""
        Else
            msPrintOrderListAll = UCase(msPrintOrderListAll)
        End If
        'GC-356
        If Not goFC.GetParamValue("PackSumKPTYPE", mvPackSumKPTYPE) Then
            mvPackSumKPTYPE = "N"
        Else
            mvPackSumKPTYPE = UCase(mvPackSumKPTYPE)
        End If

        'GC-423
        If Not goFC.GetParamValue("TakeOutNS", mvTakeOutNS) Then
            mvTakeOutNS = "N"
        Else
            mvTakeOutNS = UCase(mvTakeOutNS)
        End If

        '列印Check時位置向左或向右測試  2004/6/7
        inputStr = GetSetting("AP7", "TM", "TMXLT")
        If inputStr = "" Then
            inputStr = "90"
        End If
        mvXLT = CInt(Val(inputStr))
        ' Values outside 0..300 fall back to 90. For example, "-5" gives -5 and is reset to 90,
        ' "350" is reset to 90, while "abc" gives 0 and is kept as a zero offset.
        If mvXLT < 0 Or mvXLT > 300 Then mvXLT = 90

        ' This must be read before the font size block below, because the default kitchen-list
        ' font size depends on it.
        If Not goFC.GetParamValue("PrintKListWithAmt", msPrintKListWithAmt) Then
            msPrintKListWithAmt = ""
        Else
            msPrintKListWithAmt = UCase(msPrintKListWithAmt)
        End If

        '20180420 kp位置調右邊點
        If msPrintKListWithAmt = "Y" Then
            miKPListFontSize = 12
        Else
            miKPListFontSize = 13
        End If

        ' A configured size overrides the default, but anything below 5 is treated as invalid. For
        ' example, "4" with PrintKListWithAmt = "Y" gives 12, and "0" or "abc" (Val = 0) without
        ' it gives 13. Sizes of 5 or more are used as given.
        If goFC.GetParamValue("KPListFontSize", inputStr) Then
            miKPListFontSize = CInt(Val(inputStr))
            If miKPListFontSize < 5 Then
                If msPrintKListWithAmt = "Y" Then
                    miKPListFontSize = 12
                Else
                    miKPListFontSize = 13
                End If
            End If
        End If

        ' Page setup runs after mvXLT is validated, because the left margin is taken from it.
        ' Preview and the abort window are switched off.
        With vsp
            .PhysicalPage = True
            .Orientation = VSPrinter8Lib.OrientationSettings.orPortrait
            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbBoxRows
            .MarginLeft = mvXLT
            .Preview = False
            .AbortWindow = False
        End With
        ' The other three margins are zeroed after the With block, so only the left margin carries
        ' the configured offset.
        vsp.PhysicalPage = False
        vsp.MarginRight = 0
        vsp.MarginTop = 0
        vsp.MarginBottom = 0

        '是否列印信用卡找零
        If Not goFC.GetParamValue("PrintCheckChange", msPrintCheckChange) Then
            msPrintCheckChange = "N"
        Else
            msPrintCheckChange = UCase(msPrintCheckChange)
        End If

        If Not goFC.GetParamValue("HideTimeMark", mvHideTimeMark) Then
            mvHideTimeMark = "N"
        Else
            mvHideTimeMark = UCase(mvHideTimeMark)
        End If

        'P單不印時間	Y/N(default N)
        If Not goFC.GetParamValue("PrintCheckNoTime", mvPrintCheckNoTime) Then
            mvPrintCheckNoTime = "N"
        Else
            mvPrintCheckNoTime = UCase(mvPrintCheckNoTime)
        End If
        'P單不印出單人員	Y/N(default N)
        If Not goFC.GetParamValue("PrintCheckNoNo", msPrintCheckNoNo) Then
            msPrintCheckNoNo = "N"
        Else
            msPrintCheckNoNo = UCase(msPrintCheckNoNo)
        End If
        'P單印進入時間	Y/N(default N)
        If Not goFC.GetParamValue("PrintCheckEnterTime", mvPrintCheckEnterTime) Then
            mvPrintCheckEnterTime = "N"
        Else
            mvPrintCheckEnterTime = UCase(mvPrintCheckEnterTime)
        End If
        'K單印進入時間	Y/N(default N)
        If Not goFC.GetParamValue("PrintOrderEnterTime", mvPrintOrderEnterTime) Then
            mvPrintOrderEnterTime = "N"
        Else
            mvPrintOrderEnterTime = UCase(mvPrintOrderEnterTime)
        End If

        'P單印顧客姓名/代號
        If Not goFC.GetParamValue("PrintCheckCustName", mvPrintCheckCustName) Then
            mvPrintCheckCustName = "N"
        Else
            mvPrintCheckCustName = UCase(mvPrintCheckCustName)
        End If

        '20170306 CI25022
        If Not goFC.GetParamValue("PrintCheckInvHead", msPrintCheckInvHead) Then
            msPrintCheckInvHead = "N"
        Else
            msPrintCheckInvHead = UCase(msPrintCheckInvHead)
        End If

        'PACK行高
        mvPrintPackFontSize = 14
        If goFC.GetParamValue("PrintPackFontSize", inputStr) Then
            mvPrintPackFontSize = CSng(ValFS(inputStr))
        End If
        If mvPrintPackFontSize < 5 Then
            mvPrintPackFontSize = 14
        End If

' Normal completion and the error path both leave through here. On Error Resume Next stops
' anything at the exit from raising again.
ExitPoint:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ' The routine name passed to ErrorProc identifies where the failure happened, and Resume
        ' ExitPoint then ends the method without retrying the failed statement.
        Call ErrorProc("frmTM88_initForm")
        Resume ExitPoint
        Resume Next

    End Sub


End Class
