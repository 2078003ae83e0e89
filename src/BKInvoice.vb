' Prints invoice slips to a serial receipt printer and can also hand invoice printing to a
' separate BKInvoice.exe program. The caller fills the public fields, and the constructor sets
' defaults and reads "BK3"/"IP" settings, before one of three entry points runs. PrintInvE and
' PrintByWPT810 each open a port, build the header, a barcode and two QR codes from an item list
' of "name:qty:price[:flag[:amount]]" strings, send everything, and close the port on every exit
' path. The invoice term, the ROC year (Gregorian year minus 1911) and an encrypted block from
' QRDLL.dll or QREncrypter go into the first QR text, and the items are split by byte budget
' between the two QR codes. PrintInv writes a pipe-delimited file, starts BKInvoice.exe and polls
' for an output or error file to learn the result.
Imports System.Text
Imports com.tradevan.qrutil

Partial Public Module bmINVLib
Public Class InvPrinter
    Public InvPrintPort As String
    Public InvPrintType As String
    Public InvType As String
    Public InvNO As String
    Public CheckNo As String
    Public BNo As String
    Public CardNo As String
    Public VIPNo As String
    Public ProcMsg As String
    Public ErrorMsg As String
    Public ErrorCode As String
    Public Head0 As String
    Public Head1 As String
    Public Head2 As String
    Public Head3 As String
    Public TblName As String
    Public POSID As String
    Public InvDate As String
    Public UserID As String
    Public StoreID As String
    Public Remark As String
    Public Buyer As String
    Public BottomLine1 As String
    Public BottomLine2 As String
    Public InvAmt As Decimal
    Public InvPreTaxAmt As Decimal
    Public NTAmt As Decimal
    Public DeductAmt As Decimal
    Public SCharge As Decimal
    Public Discount As Decimal
    Public TaxAdd As Decimal
    Public OrderAmt As Decimal
    Public Cash As Decimal
    Public Change As Decimal
    Public PrintCheckNTAmt As Decimal

    Public CarrierType As String
    Public CarrierCode As String
    Public LoveCode As String
    Public RandomCode As String
    Public PayType As String
    'E發票用
    Public INVE_SetInvAmt As String
    Public INVE_CarrierType As String
    Public INVE_CarrierCode As String
    Public INVE_LoveCode As String
    Public CCardNo As String
    Public CCardRef As String
    Public vCardNo As String
    Public VCardRef As String
    Public VCardBPoint As String
    Public VCardBalPoint As String
    Public PassportNo As String
    'UCard
    Public UCard_PayType As String
    Public UCardBalance As String
    Public INV_UCARDMSG_1 As String
    Public INV_UCARDMSG_2 As String
    Public INV_UCARDMSG_3 As String
    ''' <summary>
    ''' QR encryption key, loaded from the "QRCode" setting in New; PrintInvE falls back to a
    ''' literal key when it is empty and then keeps that value for later calls.
    ''' </summary>
    Private mvInvE_QRKey As String
    Public INVE_UCARDMSG_1 As String
    Public INVE_UCARDMSG_2 As String
    Public INVE_UCARDMSG_3 As String
    Public INVE_UCARDMSG_4 As String
    Public INVE_UCARDMSG_5 As String

    Public InvE_UCardLine_1 As String
    Public InvE_UCardLine_2 As String
    Public InvE_UCardLine_3 As String
    Public InvE_UCardLine_4 As String
    Public InvE_UCardLine_5 As String
    Public PageCount As Integer
    Public piInvTailJump As Integer
    Public piInvHeadSKip As Integer
    Public RNo As Integer
    Public HGONo As String
    Public VIPInfo As String
    '安心餐券
    Public INV_MKT_TEXT As String
    Private Const mcTLINES = 36 'T70E2單行最大字數
    Private Const mcHEADLINES = 9 '抬頭行數(含空白行)
    Private mcPLINES = 24
    Private mlsItems As List(Of String)
    ''' <summary>
    ''' These three paths are set in New, under gWorkDir when it is set. PrintInv deletes all three
    ''' before each run and then uses them as its only channel to BKInvoice.exe.
    ''' </summary>
    Private msInFile As String = ""  '寫入發票列印資料
    Private msOutFile As String = "" '輸出已列印發票號
    Private msErrFile As String = "" '列印發票時錯誤訊息
    Private mvInvEPrintLogo As String = ""
    Private mvChkPrintTime As String = ""
    Private mvChkPrintStoreNo As String = ""
    Private mvChkNoInvCopy As String = ""
    Private mvUpdInvNo As String = ""
    Private mvPrintTblName As String = ""
    Private mvInvTotalDscp As String = ""
    Private mvItemUseKPType As String = ""
    Private mvNoRemark As String = ""
    Private mvNoUserID As String = ""
    Private mvNoBottomLine As String = ""
    Private mvM6X8base As Integer = 500
    Public mvSE_StoreName As String = ""

    ''' <summary>
    ''' Raw printer byte sequences that PrintByWPT810 concatenates into its output. Before sending,
    ''' that method overwrites the two bytes after the first three of the QR data leading sequence
    ''' with the real data length.
    ''' </summary>
    Private PEC_SelectPageMode As String = Chr(27) & Chr(2)
    Private PEC_PrintAndCancelPageMode As String = Chr(27) & Chr(3)
    Private PEC_FeedPartialCut1 As String = Chr(29) & "VB" & Chr(0)
    Private PEC_PrintNvImage As String = Chr(28) & "p" & Chr(1) & "0"
    Private PEC_SelectFontSmoothing As String = Chr(29) & "b" & Chr(1)
    Private PEC_SelectGlobalFontW1H1 As String = Chr(29) & "!" & Chr(0)
    Private PEC_SelectGlobalFontW1H2 As String = Chr(29) & "!" & Chr(1)
    Private PEC_SelectGlobalFontW2H2 As String = Chr(29) & "!" & Chr(17)
    Private PEC_SelectFontBoldMode As String = Chr(27) & "E" & Chr(1)
    Private PEC_CancelFontBoldMode As String = Chr(27) & "E" & Chr(0)
    Private PEC_PaperFeed20Dots As String = Chr(27) & "J" & Chr(20)
    Private PEC_PaperFeed12Dots As String = Chr(27) & "J" & Chr(12)
    Private PEC_PaperBackFeed100Dots As String = Chr(27) & "K" & Chr(100)
    Private PEC_PaperBackFeed32Dots As String = Chr(27) & "K" & Chr(32)
    Private PEC_PaperBackFeed72Dots As String = Chr(27) & "K" & Chr(72)
    Private PEC_SelectAlignLeft As String = Chr(27) & "a" & Chr(0)
    Private PEC_SelectAlignCenter As String = Chr(27) & "a" & Chr(1)
    Private PEC_SelectAlignRight As String = Chr(27) & "a" & Chr(2)
    Private PEC_SelectBarCodeWidthDot1 As String = Chr(29) & "w" & Chr(1)
    Private PEC_SelectBarCodeHighDot48 As String = Chr(29) & "h" & Chr(48)
    Private PEC_PrnBarCode39EndByNull As String = Chr(29) & "k" & Chr(4)
    Private PEC_PrnBarCode39EndByNullEND As String = Chr(0)
    Private PEC_SelectQrCodeSize3Dot As String = ""
    Private PEC_SelectQrCodeSize4Dot As String = ""
    Private PEC_SelectQrCodeErrorCorrectionLevelL As String = Chr(29) & "(k" & Chr(3) & Chr(0) & "1E0"
    Private PEC_SelectQrCodeVersion6 As String = ""
    Private PEC_QrCodeDataStoreLeading As String = Chr(29) & "(k" & Chr(3) & Chr(0) & "1P0"
    Private PEC_QrDataPrint As String = Chr(29) & "(k" & Chr(3) & Chr(0) & "1Q0"

    Private Declare Ansi Sub QRCodeINV Lib "QRDLL.dll" (ByVal InvoiceNumber As String, ByVal InvoiceDate As String, ByVal InvoiceTime As String, ByVal RandomNumber As String, ByVal SalesAmount As Double, ByVal TaxAmount As Decimal, ByVal TotalAmount As Decimal, ByVal BuyerIdentifier As String, ByVal RepresentIdentifier As String, ByVal SellerIdentifier As String, ByVal BusinessIdentifier As String, ByVal AESKey As String, ByVal output As String, ByRef errorCode As Integer)

    ''' <summary>
    ''' Used by QRCodeAES, TestQREncode and testAES. Each caller passes a 24-space string as out and
    ''' reads its result back from that same string.
    ''' </summary>
    Private Declare Ansi Sub Encrypt Lib "QRDLL.dll" (ByVal cipherText As String, ByVal key As String, ByVal out As String)

    '傳入品名串
    '傳出第一組印品名的起始(0起始)
    '傳出第二組印品名的起始(0起始)
    '傳回 第一/第二 組的品名項數合計
    Private Function GetQRItemCount(ByVal pvArrItem() As String, ByRef pvQRCount1 As Integer, ByRef pvQRCount2 As Integer) As Integer
        ' Budgets bytes with Encoding.Default, the same measure PrintInvE uses when padding both
        ' QR texts to 170 bytes. On any error, the counts gathered so far are still returned
        ' through Fun_Exit.
        On Error GoTo Err_Proc
        Dim li As Integer
        Dim liQRCount1 As Integer = 0
        Dim liQRCount2 As Integer = 0
        Dim liItemCount As Integer = pvArrItem.Length
        Dim liBYTECount As Integer
        Dim liQRLimitLen1 As Integer = 99
        '第一段可印幾項
        liBYTECount = 0
        ' The first QR code starts at 99 bytes to leave room for the header PrintInvE puts in
        ' front, so items get at most 71 bytes. Counting stops at the first item that does not
        ' fit, so a smaller item later in the list is never tried. Example: 30-byte items give
        ' 99+30+30 = 159, and a third item would reach 189, so 2 items go in.
        liBYTECount = liQRLimitLen1
        For li = 0 To UBound(pvArrItem)
            If liBYTECount + Encoding.Default.GetByteCount(pvArrItem(li)) > 170 Then Exit For
            liBYTECount += (Encoding.Default.GetByteCount(pvArrItem(li)))
            liQRCount1 += 1
        Next
        '第二段可印幾項
        liQRCount2 = 0
        ' The second QR code starts at 2 bytes for its "**" prefix and allows up to 110.
        ' Continuing the example with 30-byte items: 32, 62, 92, and then 122 is over, so 3 items
        ' go in. Any items left after both passes are not counted and are not put into either QR
        ' code.
        If liQRCount1 < liItemCount Then
            liBYTECount = 2
            For li = liQRCount1 To UBound(pvArrItem)
                If liBYTECount + Encoding.Default.GetByteCount(pvArrItem(li)) > 110 Then Exit For
                liBYTECount += (Encoding.Default.GetByteCount(pvArrItem(li)))
                liQRCount2 += 1
            Next
        End If

Fun_Exit:
        On Error Resume Next
        pvQRCount1 = liQRCount1
        pvQRCount2 = liQRCount2
        GetQRItemCount = liQRCount1 + liQRCount2
        Exit Function
Err_Proc:
        ErrorProc("GetQRItemCount")
        GoTo Fun_Exit
    End Function

    '傳入的品名串清單需符合限制 : 50+120
    Public Function PrintInvE(ByRef plsItems As System.Collections.Generic.List(Of String), Optional ByVal pvReprint As Boolean = False) As Boolean
        On Error GoTo Err_Proc
        Dim larData() As String  '傳入的品名陣列
        Dim larItem() As String
        Dim liLen As Integer
        Dim llOK As Boolean = False
        WriteLog("PrintInvE:" & Me.InvNO)
        ' An empty InvNO makes setTestData overwrite this object's fields and replace plsItems
        ' with 12 sample items before printing.
        If Me.InvNO = "" Then
            setTestData(plsItems, 12)
        End If
        Dim lsData1 As String
        Dim lsData2 As String
        Dim lsHead(4) As String
        Dim li As Integer
        Dim lsSecNo As String
        ' Takes the printed date and time from msFileDate when it is set, otherwise from Now, and
        ' normalises both to "yyyy-MM-dd HH:mm:ss".
        Dim lsFullDate As String = bmBase.FormatFS(IIf(msFileDate = "", Now, msFileDate), "yyyy-MM-dd HH:mm:ss")
        Dim lsTermText As String = ""
        Dim lsInvDate2 As String
        Dim lvInvTotal As Object
        Dim liYear As Integer
        Dim lsData As String
        Dim lsItemID As String
        Dim lvItemQty As Object
        Dim lvItemPrice As Object
        Dim ldNTTotal As Decimal
        Dim lsBottomLine As String = ""
        Dim lsPayTypeDscp As String
        Dim lsQtyPriceText As String
        Dim lsMonth As String
        Dim lsTermEndMonth As String = ""
        Dim lvItemLine As Object
        Dim li1stQRItemCount As Integer
        Dim li1stItem As Integer
        Dim li2ndItem As Integer
        Dim lsPayment As String = ""
        Dim liPageLen As Integer
        Dim liPrnPort As IntPtr
        Dim lcPrnPort As String
        Dim ldNTItemPrice As Decimal
        Dim lsTAmt As String

        mvInvEPrintLogo = UCase(GetSetting("BK3", "IP", "chkInvEPrintLogo", ""))

        Dim lsSE_StoreName As String
        Dim lsWPT810 As String = GetSetting("BK3", "IP", "chkWPT810", "")
        '取後八碼統編
        Head1 = Microsoft.VisualBasic.Right(Head1, 8)

        lcPrnPort = ""
        lcPrnPort = InvPrintPort
        ' Opens the port named by the InvPrintPort field. EP_Close in Exit_Proc closes it on both
        ' the success path and the error path.
        EP_Open(lcPrnPort, liPrnPort, 9600, 0)

        If GetSetting("BK3", "IP", "chkPrintTblName", "") = "Y" Then
            mvPrintTblName = "Y"
        Else
            mvPrintTblName = "N"
        End If

        lvInvTotal = Trim(GetSetting("BK3", "IP", "txtInvTotalDscp", ""))
        If lvInvTotal = "" Then lvInvTotal = "餐飲費"

        Dim lsLastWord As String
        ' A TblName ending in 入, 費 or 收 becomes the total description in place of the configured
        ' or default text.
        lsLastWord = RightFS(TblName, 1)
        Select Case lsLastWord
            Case "入", "費", "收"
                lsSE_StoreName = TblName
                lvInvTotal = lsSE_StoreName
            Case Else
                lsSE_StoreName = ""
        End Select

        liLen = plsItems.Count
        ReDim larData(liLen - 1)
        ldNTItemPrice = 0
        ldNTTotal = 0
        'L.1 檢查商品陣列資料格式
        For li = 0 To plsItems.Count - 1
            lvItemLine = plsItems.Item(li)
            larItem = Split(lvItemLine, ":")
            lvItemPrice = 0
            lsTAmt = ""
            If UBound(larItem) < 2 Then
                WriteLog("Item資料錯誤")
                larData(li) = ":" & "ERROR_ITEM:1:0"
            Else
                larData(li) = ":" & larItem(0) & ":" & larItem(1) & ":" & larItem(2)
            End If
            If UBound(larItem) >= 3 Then
                lsTAmt = Trim(larItem(3))
                If UBound(larItem) >= 4 Then
                    lvItemPrice = ValFS(larItem(4) & "")
                End If
            End If
            If lsTAmt = "NT" Then
                ldNTItemPrice = lvItemPrice
            Else
                ldNTItemPrice = 0
            End If
            ldNTTotal = ldNTTotal + ldNTItemPrice
        Next
        ' InvDate must be laid out as "yyyy/MM/dd", because the month and day are cut from fixed
        ' positions. Example: "2019/02/01" gives liYear 108, lsMonth "02", lsInvDate2 "01", the
        ' term "108年01-02月" and the end month "02".
        liYear = Year(Me.InvDate) - 1911

        lsMonth = Microsoft.VisualBasic.Mid(Me.InvDate, 6, 2)
        lsInvDate2 = Microsoft.VisualBasic.Mid(Me.InvDate, 9, 2)
        ' There is no Case Else, so a month outside 1 to 12 leaves both the term text and the end
        ' month empty.
        Select Case ValFS(lsMonth)
            Case 1, 2
                lsTermText = liYear & "年01-02月"
                lsTermEndMonth = "02"
            Case 3, 4
                lsTermText = liYear & "年03-04月"
                lsTermEndMonth = "04"
            Case 5, 6
                lsTermText = liYear & "年05-06月"
                lsTermEndMonth = "06"
            Case 7, 8
                lsTermText = liYear & "年07-08月"
                lsTermEndMonth = "08"
            Case 9, 10
                lsTermText = liYear & "年09-10月"
                lsTermEndMonth = "10"
            Case 11, 12
                lsTermText = liYear & "年11-12月"
                lsTermEndMonth = "12"
        End Select

        Dim ldPageLen As Decimal
        Dim liCutPos As Decimal = 3.8

        '判斷機型
        ldPageLen = 74.5

        ' When the chkWPT810 setting is "Y", the page is 3 units longer and the logo uses a
        ' different command. Without a logo, both printer types center Head0 the same way: an
        ' 8-byte Head0 gets (34-8)\2 = 13 leading spaces.
        If lsWPT810 = "Y" Then
            ldPageLen = ldPageLen + 3

            EP_Put(lcPrnPort, liPrnPort, ESC_PageSet_CMD(52, ldPageLen, 0))

            If mvInvEPrintLogo = "Y" Then
                EP_Put(lcPrnPort, liPrnPort, ESC_Locate_QR_CMD(3, 1))
                lsData = Chr(28) & "p" & Chr(1) & Chr(0)
                EP_Put(lcPrnPort, liPrnPort, lsData)
            Else
                lsData = Space((34 - Encoding.Default.GetBytes(Head0).Length) \ 2) & Head0
                EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(1.8, 1, 0, 1, 1, 0, 0, lsData))
            End If
        Else
            EP_Put(lcPrnPort, liPrnPort, ESC_PageSet_CMD(52, ldPageLen, 0))
            If mvInvEPrintLogo = "Y" Then
                EP_Put(lcPrnPort, liPrnPort, EPSON_TM.Print_NV_Data(1.45, 0, 32, 32, 1, 1, 0, 0, 8))
            Else
                lsData = Space((34 - Encoding.Default.GetBytes(Head0).Length) \ 2) & Head0
                EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(1.8, 1, 0, 1, 1, 0, 0, lsData))
            End If
        End If

        If pvReprint Then
            lsData = "電子發票證明聯"
            EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(3.5, 1, 0, 1, 1, 1, 0, lsData))
            lsData = "補印"
            EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(3.5, 30, 0, 1, 1, 0, 0, lsData))
        Else
            lsData = " 電子發票證明聯"
            EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(3.5, 1, 0, 1, 1, 1, 0, lsData))
        End If

        lsData = "  " & lsTermText
        EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(5.3, 1, 0, 1, 1, 1, 0, lsData))
        ' Prints the first two characters of the invoice number, a dash, and the last eight.
        ' Example: "XX12345678" prints as "XX-12345678".
        lsData = Microsoft.VisualBasic.Left(Me.InvNO, 2) & "-" & Microsoft.VisualBasic.Right(Me.InvNO, 8)
        EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(7, 1, 0, 1, 1, 2, 0, lsData))
        lsData = bmBase.FormatFS(lsFullDate, "yyyy-MM-dd HH:mm:ss")
        If Me.BNo <> "" Then lsData = lsData & "  格式:25"
        If pvReprint Then lsData &= " 補印"
        EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(8, 1, 0, 1, 0, 0, 0, lsData))

        lsData = "隨機碼:" & Me.RandomCode & FixLenRight("總計:" & InvAmt, 22)
        EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(9, 1, 0, 1, 0, 0, 0, lsData))
        lsData = "賣方:" & RightFS(Head1, 8)
        If Me.BNo <> "" Then lsData = lsData & FixLenRight("買方:" & Me.BNo, 20)
        EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(10, 1, 0, 1, 0, 0, 0, lsData))

        ' The barcode text is ROC year, term end month, invoice number and random code. Example:
        ' 108, "02", "XX12345678" and "1234" give "10802XX123456781234".
        Dim lsQRInvData As String = liYear & lsTermEndMonth & Me.InvNO & Me.RandomCode
        EP_Put(lcPrnPort, liPrnPort, ESC_Locate_Bar_CMD(11, 4))

        EP_Put(lcPrnPort, liPrnPort, ESC_Barcode_CMD(0, 0, 50, 1, 69, lsQRInvData))

        ' The first QR text begins with the invoice number, the ROC date (year, month, day) and
        ' the random code, followed by two 8-character hex amounts, the buyer id, the seller id
        ' and the encrypted block.
        lsHead(0) = Me.InvNO
        lsHead(0) = lsHead(0) & liYear & lsMonth & lsInvDate2
        lsHead(0) = lsHead(0) & Me.RandomCode

        ' With a buyer, the first amount is the pre-tax amount, with the tax-free total added
        ' unless the two are already equal, and the second amount is InvAmt. Without a buyer,
        ' InvAmt is written twice and the buyer id is "00000000". Example: InvAmt 168 makes Hex
        ' give "A8", which FixLenRightWith0 widens to 8 characters.
        If Me.BNo <> "" Then
            If Me.InvPreTaxAmt = ldNTTotal Then
                lsHead(0) = lsHead(0) & FixLenRightWith0(Hex(Me.InvPreTaxAmt), 8)
            Else
                lsHead(0) = lsHead(0) & FixLenRightWith0(Hex(Me.InvPreTaxAmt + ldNTTotal), 8)
            End If

            lsHead(0) = lsHead(0) & FixLenRightWith0(Hex(Me.InvAmt), 8)
            lsHead(0) = lsHead(0) & Me.BNo
        Else
            lsHead(0) = lsHead(0) & FixLenRightWith0(Hex(Me.InvAmt), 8)
            lsHead(0) = lsHead(0) & FixLenRightWith0(Hex(Me.InvAmt), 8)
            lsHead(0) = lsHead(0) & "00000000"
        End If

        lsHead(0) = lsHead(0) & Head1

        If mvInvE_QRKey = "" Then mvInvE_QRKey = "YOUR_QR_AES_KEY"

        ' Encrypts InvNO followed by RandomCode, which is 14 characters for a 10-character invoice
        ' number and a 4-digit random code.
        lsHead(0) = lsHead(0) & QRCodeAES(Me.InvNO, Me.RandomCode, mvInvE_QRKey)

        'QR CODE
        li1stQRItemCount = GetQRItemCount(larData, li1stItem, li2ndItem)
        lsHead(0) = lsHead(0) & ":" & "**********"
        lsHead(0) = lsHead(0) & ":" & li1stQRItemCount
        lsHead(0) = lsHead(0) & ":" & liLen
        lsHead(0) = lsHead(0) & ":" & "1"
        lsData1 = lsHead(0)
        For li = 0 To li1stItem - 1
            lsData1 = lsData1 & larData(li)
        Next
        ' Both QR texts are padded with spaces to at least 170 bytes, so the two printed codes are
        ' usually the same size. A text already longer than 170 bytes is left as it is.
        liPageLen = Encoding.Default.GetByteCount(lsData1)
        If liPageLen < 170 Then
            lsData1 = lsData1 & Space(170 - liPageLen)
        End If

        lsData2 = "**"
        For li = li1stItem To li1stItem + li2ndItem - 1
            lsData2 = lsData2 & larData(li)
        Next
        liPageLen = Encoding.Default.GetByteCount(lsData2)
        If liPageLen < 170 Then
            lsData2 = lsData2 & Space(170 - liPageLen)
        End If

        ' The two QR codes share a row and differ only in their horizontal position, which is 4
        ' for the first and 20 for the second.
        EP_Put(lcPrnPort, liPrnPort, ESC_Locate_QR_CMD(13, 4))
        'Version6, Ecc=L, ModelDef=2, Cell=2.13mm
        EP_Put(lcPrnPort, liPrnPort, ESC_QRCode_CMD(50, 3, 49, lsData1))
        EP_Put(lcPrnPort, liPrnPort, ESC_Locate_QR_CMD(13, 20))
        EP_Put(lcPrnPort, liPrnPort, ESC_QRCode_CMD(50, 3, 49, lsData2))

        ' Only an invoice with a buyer id gets a detail list after the proof slip, separated from
        ' it by a form feed. Both branches print the same return note and the same store line
        ' before the form feed.
        If Me.BNo <> "" Then
            lsData = "** 退貨請憑紙本電子發票正本辦理 **"
            EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(18.7, 1, 0, 1, 0, 0, 0, lsData))
            li = li + 1
            If mvPrintTblName = "Y" Then
                lsData = Me.StoreID & "(" & Me.POSID & ")"
            Else
                ' The sequence number is the last four characters of CheckNo with each "-" turned
                ' into "0". Example: "1812310001" gives "0001".
                lsSecNo = Microsoft.VisualBasic.Right(Me.CheckNo, 4)
                lsSecNo = Replace(lsSecNo, "-", "0")
                lsData = "櫃:" & FixLenLeft(Me.StoreID, 12) & " 機:" & Me.POSID & " 序:" & lsSecNo
            End If
            EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(19.6, 1, 0, 1, 0, 0, 0, lsData))
            li = li + 1
            lsData = Chr(12)
            EP_Put(lcPrnPort, liPrnPort, lsData)
            lsData = "--------------------------------"
            EP_Put(lcPrnPort, liPrnPort, lsData)
            EP_Put(lcPrnPort, liPrnPort, vbNewLine)

            lsData = "          銷 貨 明 細 表"
            EP_Put(lcPrnPort, liPrnPort, lsData & vbLf)
            lsData = "營業人統編:" & Microsoft.VisualBasic.Right(Head1, 8)
            EP_Put(lcPrnPort, liPrnPort, lsData & vbLf)
            lsData = "櫃號:" & Me.StoreID & "  機號:" & Me.POSID
            EP_Put(lcPrnPort, liPrnPort, lsData & vbLf)
            ' The phone number is whatever follows "TEL:" in Head3. When "TEL:" is absent, InStr
            ' returns 0, so the text starts from the fourth character of Head3.
            lvInvTotal = Microsoft.VisualBasic.Mid(Head3, InStr(1, Head3, "TEL:") + 4)
            lsData = "電話:" & lvInvTotal
            EP_Put(lcPrnPort, liPrnPort, lsData & vbLf)
            lsData = "備註:"
            EP_Put(lcPrnPort, liPrnPort, lsData & vbLf)
            lsData = "--------------------------------"
            EP_Put(lcPrnPort, liPrnPort, lsData)
            EP_Put(lcPrnPort, liPrnPort, vbNewLine)
            '待下傳商品項次
            li = 26
            For li = 0 To plsItems.Count - 1
                lvItemLine = plsItems.Item(li)
                larItem = Split(lvItemLine, ":")
                lsItemID = larItem(0)
                lvItemQty = Val(larItem(1) & "")
                ' An item of name:qty:price alone, which the check above accepts, prints qty x price.
                lsTAmt = "" : lvItemPrice = lvItemQty * Val(larItem(2) & "")
                If UBound(larItem) >= 3 Then lsTAmt = larItem(3) & ""
                If UBound(larItem) >= 4 Then lvItemPrice = Val(larItem(4) & "")
                lsData = lsItemID
                If lsTAmt = "NT" Then
                    lsQtyPriceText = "X" & lvItemQty & "  $" & lvItemPrice & "TN"
                Else
                    lsQtyPriceText = "X" & lvItemQty & "  $" & lvItemPrice & "TX"
                End If

                ' Compares the byte width of the name plus the character length of the quantity
                ' text against 32 columns. If they fit, both go on one line with the quantity text
                ' right-aligned. Otherwise the name takes its own line and the quantity text is
                ' right-aligned on the next line.
                If Encoding.Default.GetByteCount(lsItemID) + Len(lsQtyPriceText) <= 32 Then
                    lsData = lsItemID & FixLenRight(lsQtyPriceText, 32 - (Encoding.Default.GetByteCount(lsItemID)))
                    EP_Put(lcPrnPort, liPrnPort, lsData)
                    EP_Put(lcPrnPort, liPrnPort, vbNewLine)
                Else
                    lsData = lsItemID
                    EP_Put(lcPrnPort, liPrnPort, lsData)
                    EP_Put(lcPrnPort, liPrnPort, vbNewLine)

                    lsData = FixLenRight(lsQtyPriceText, 32)
                    EP_Put(lcPrnPort, liPrnPort, lsData)
                    EP_Put(lcPrnPort, liPrnPort, vbNewLine)
                End If
            Next

            ' Only the taxable part is divided by 1.05 and rounded half up, after which the
            ' tax-free total is added back. Tax is the taxable part minus its rounded net.
            ' Example: InvAmt 198 with 30 tax-free gives 168/1.05 = 160, so sales are 190, tax is
            ' 8 and the total is 198.
            lsData = "銷售額"
            EP_Put(lcPrnPort, liPrnPort, lsData & FixLenRight("$" & (Int((Me.InvAmt - ldNTTotal) / 1.05 + 0.5) + ldNTTotal), 32 - Encoding.Default.GetByteCount(lsData)))
            EP_Put(lcPrnPort, liPrnPort, vbNewLine)
            li = li + 1
            lsData = "稅額"
            EP_Put(lcPrnPort, liPrnPort, lsData & FixLenRight("$" & ((Me.InvAmt - ldNTTotal) - Int((Me.InvAmt - ldNTTotal) / 1.05 + 0.5)), 32 - Encoding.Default.GetByteCount(lsData)))
            EP_Put(lcPrnPort, liPrnPort, vbNewLine)
            li = li + 1
            lsData = "總計"
            EP_Put(lcPrnPort, liPrnPort, lsData & FixLenRight("$" & Me.InvAmt, 32 - Encoding.Default.GetByteCount(lsData)))
            EP_Put(lcPrnPort, liPrnPort, vbNewLine)
            li = li + 1
            lsPayTypeDscp = "付款方式"
            EP_Put(lcPrnPort, liPrnPort, lsPayTypeDscp & FixLenRight(lsPayment, 32 - Encoding.Default.GetByteCount(lsPayTypeDscp)))
            EP_Put(lcPrnPort, liPrnPort, vbNewLine)
            li = li + 1
            lsData = "" & lsBottomLine
            ' A Remark starting with "C/N" prints masked, showing only its last four characters
            ' after "XXXX-".
            If Microsoft.VisualBasic.Left(Remark, 3) = "C/N" Then
                lsData = lsData & "[C/N:XXXX-" & Microsoft.VisualBasic.Right(Remark, 4) & "]"
            End If
            EP_Put(lcPrnPort, liPrnPort, lsData)
            EP_Put(lcPrnPort, liPrnPort, vbNewLine)
            li = li + 1
        Else
            lsData = "  "
            lsData = "** 退貨請憑紙本電子發票正本辦理 **"
            EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(18.7, 1, 0, 1, 0, 0, 0, lsData))
            li = li + 1
            If mvPrintTblName = "Y" Then
                lsData = Me.StoreID & "(" & Me.POSID & ")"
            Else
                lsSecNo = Microsoft.VisualBasic.Right(Me.CheckNo, 4)
                lsSecNo = Replace(lsSecNo, "-", "0")
                lsData = "櫃:" & FixLenLeft(Me.StoreID, 12) & " 機:" & Me.POSID & " 序:" & lsSecNo
            End If
            EP_Put(lcPrnPort, liPrnPort, ESC_Prn_CMD(19.6, 1, 0, 1, 0, 0, 0, lsData))
            li = li + 1
            lsData = Chr(12)
            EP_Put(lcPrnPort, liPrnPort, lsData)
        End If
        ' Cutting the paper is the last command, so llOK becomes True only when every earlier
        ' command was sent without raising an error.
        EP_Put(lcPrnPort, liPrnPort, ESC_CutPaper_CMD(66, 0))

        llOK = True

Exit_Proc:
        On Error Resume Next
        EP_Close(lcPrnPort, liPrnPort)
        PrintInvE = llOK
        Exit Function
Err_Proc:
        ErrorProc("InvPrinter_PrintInvE")
        GoTo Exit_Proc
    End Function

    Function TestQREncode(ByVal psText As String, ByVal psAESKey As String) As String
        ' Calls the same native Encrypt as QRCodeAES, but on any text, without the
        ' invoice-number-and-random-code concatenation and without error handling.
        Dim lsArray As String = Space(24)
        Dim outvar As String = Space(24)
        Encrypt(psText, psAESKey, outvar)
        lsArray = outvar
        TestQREncode = lsArray
    End Function

    '加密
    Function QRCodeAES(ByVal psBNo As String, ByVal psRandomNo As String, ByVal psAESKey As String) As String
        ' Any error is logged by ErrorProc, and the function then returns the buffer as it stands,
        ' which is still 24 spaces if Encrypt raised the error.
        On Error GoTo Err_Proc
        Dim lsArray As String = Space(24)
        Dim outvar As String = Space(24)

        Dim lsText As String = psBNo & psRandomNo
        Encrypt(lsText, psAESKey, outvar)
        lsArray = outvar

Fun_Exit:
        On Error Resume Next
        QRCodeAES = lsArray
        Exit Function
Err_Proc:
        ErrorProc("QRCodeAES")
        GoTo Fun_Exit
    End Function

    Public Function testAES(ByVal pvBNo, ByVal pvRandomNo) As Boolean
        ' Shows the encrypted result of a fixed 14-character sample in a message box. It returns
        ' True when Encrypt raised no error, and the two parameters do not affect the result.
        On Error GoTo Err_Proc
        Dim outvar As String
        Dim llOK As Boolean = False
        Dim lsText As String
        Dim lsKey As String

        outvar = Space(24)

        lsText = "CE284633466974"
        lsKey = "YOUR_QR_AES_KEY"

        Encrypt(lsText, lsKey, outvar)

        MsgBox(outvar)
        llOK = True
Exit_Proc:
        On Error Resume Next
        testAES = llOK

        Exit Function
Err_Proc:
        ErrorProc("testAES")
        GoTo Exit_Proc
    End Function

    '無傳入參數時產生測試資料
    Public Sub setTestData(ByRef plsItem As List(Of String), ByVal piItemCount As Integer)
        On Error GoTo Err_Proc
        Dim lsItemSQL As String = ""
        ' Sets the public fields to a complete sample invoice. The InvDate set here has the
        ' "yyyy/MM/dd" layout that PrintInvE cuts by position.
        InvType = "2"
        InvNO = "XX12345678"
        CheckNo = "1812310001"
        BNo = "12345678"
        CardNo = ""
        VIPNo = ""
        ProcMsg = ""
        ErrorMsg = ""
        ErrorCode = ""
        Head0 = "範例商店"
        Head1 = "12345678"
        Head2 = "0212345678"
        Head3 = "台北市範例路1號"
        TblName = ""
        POSID = "001"
        InvDate = "2019/02/01"  '巿內電發票不過卡傳入後啟當日民國年月
        UserID = "Admin"
        StoreID = "S001"
        Remark = ""
        Buyer = ""
        BottomLine1 = ""
        BottomLine2 = ""
        InvAmt = 168 'Decimal
        InvPreTaxAmt = 168 'Decimal
        NTAmt = 0 'Decimal
        DeductAmt = 0 'Decimal
        SCharge = 0 'Decimal
        Discount = 0 'Decimal
        TaxAdd = 0 'Decimal
        OrderAmt = 0 'Decimal
        Cash = 0 'Decimal
        Change = 0 'Decimal
        PrintCheckNTAmt = 0 'Decimal

        ' Clears the list first, so the sample items replace anything the caller passed in.
        plsItem.Clear()
        Select Case piItemCount
            ' More than one item builds "name:qty:100: :qty*100:" for each index. Example: index 4
            ' gives "豬肉漢堡(4):4:100: :400:". The fourth field is a single space, which PrintInvE
            ' trims to "", so no sample item counts as tax-free. Any count of 1 or less gives a
            ' single 168 item instead.
            Case Is > 1
                Dim ldItemQty1 As Decimal = 1
                Dim ldItemTAmt1 As Decimal = 100
                Dim ldItemPrice1 As Decimal = 100
                Dim lsSpace As String = " "
                Dim lsItem As String = ""
                Dim litem As String = ""
                Dim li As Integer
                litem = "豬肉漢堡"
                For li = 1 To piItemCount
                    lsItem = litem
                    ldItemQty1 = li
                    ldItemTAmt1 = li * ldItemPrice1
                    Select Case li
                        Case 1
                            lsItem = lsItem & "1"
                        Case 2
                            lsItem = lsItem & "2"
                        Case 3
                            lsItem = lsItem & "3"
                        Case Else
                            lsItem = lsItem & "(" & li & ")"
                    End Select
                    lsItemSQL = ""
                    lsItemSQL = lsItemSQL & lsItem & ":"
                    lsItemSQL = lsItemSQL & ldItemQty1 & ":"
                    lsItemSQL = lsItemSQL & ldItemPrice1 & ":"
                    lsItemSQL = lsItemSQL & lsSpace & ":"
                    lsItemSQL = lsItemSQL & ldItemTAmt1 & ":"
                    plsItem.Add(lsItemSQL)
                    lsItem = ""
                Next
            Case Else
                lsItemSQL = ""
                lsItemSQL = lsItemSQL & "餐飲費" & ":"
                lsItemSQL = lsItemSQL & "1" & ":"
                lsItemSQL = lsItemSQL & "168" & ":"
                lsItemSQL = lsItemSQL & " " & ":"
                lsItemSQL = lsItemSQL & "168"
                plsItem.Add(lsItemSQL)
        End Select
Exit_Proc:
        On Error Resume Next

        Exit Sub
Err_Proc:
        ErrorProc("setTestData")
        GoTo Exit_Proc
    End Sub

    Public Function PrintByWPT810(ByVal psInvNo As String,
                        Optional pbReprint As Boolean = False) As Boolean
        On Error GoTo Err_Proc
        Dim aryByte As Byte()
        Dim ldTotalAmt As Decimal
        Dim ldItemQty As Decimal
        Dim ldSalesAmt As Decimal
        Dim ldTax As Decimal
        Dim ldItemPrice As Decimal
        Dim ilRet As Integer
        Dim ilQRCount As Integer
        Dim ilQRCount2 As Integer
        Dim liLen As Integer
        Dim lsQRData2 As List(Of String)
        Dim lo2 As com.tradevan.qrutil.QREncrypter
        Dim llOK As Boolean = False
        Dim ilQRByteLen As Integer
        Dim liQRLen2 As Integer
        Dim lsBarCode As String
        Dim lsBuyerNo As String
        Dim lsRandomNo As String
        Dim lsTime As String
        Dim lsFInvAmt As String
        Dim lsInvDate As String
        Dim lsInvNo As String
        Dim lsFInvTotal As String
        Dim piPort As IntPtr

        Dim lcPort As String
        ' Reads the port from the "InvPrintPort" setting, not from the InvPrintPort field.
        ' PortClose in Exit_Proc closes it on every exit path.
        lcPort = GetSetting("BK3", "IP", "InvPrintPort", "")
        PortOpen(lcPort, piPort, 9600, 0, 1000, 8)

        lsQRData2 = New List(Of String)

        Dim lsSMonth As String
        Dim lsYear As String
        Dim lsInvTime As String
        Dim lsPrintEnc As String
        Dim lsDate As String = ""
        lsTime = ""
        lsYear = ""
        lsSMonth = ""
        lsInvDate = ""
        lsInvTime = ""

        Dim lsPosNo As String
        Dim lsAESKey As String = GetSetting("BK3", "IP", "QRCode", "")
        If lsAESKey = "" Then lsAESKey = "YOUR_QR_AES_KEY"

        lsInvNo = psInvNo
        lsBuyerNo = ""
        lsFInvAmt = ""
        lsFInvTotal = ""
        lsRandomNo = ""
        Dim lsArray As String
        Dim lsItem2 As String
        Dim lsRandomCode As String = ""
        ldTotalAmt = 0
        ldSalesAmt = 0
        ldItemQty = 0
        ldTax = 0
        ldItemPrice = 0
        Dim lsFCust As String
        Dim lsPrintData As String
        Dim lsStoreNo As String

        ' A one-character psInvNo loads a fixed sample invoice with one item. Passing "B" also
        ' sets a buyer number, so the format marker and the buyer line print.
        If Len(psInvNo) = 1 Then
            lsInvNo = "AB12001688"
            If psInvNo = "B" Then
                lsBuyerNo = "12345678"
            Else
                lsBuyerNo = ""
            End If
            lsFInvAmt = "100"
            lsFInvTotal = "100"

            lsRandomNo = "170909-001"
            lsRandomCode = "9876"
            Head1 = "12345678"
            lsDate = "2017/09/09"
            lsPosNo = "001"
            lsStoreNo = "DEMO"
            lsTime = "2017/09/09 15:25:36"

            lsPrintEnc = ""
            lsPrintEnc = lsPrintEnc & "餐飲費:"
            lsPrintEnc = lsPrintEnc & "1:"
            lsPrintEnc = lsPrintEnc & "100:"
            lsQRData2.Add(lsPrintEnc)
        End If

        ' GetInvDate and GetInvTerm both expect lsDate as "yyyy/MM/dd". Example: "2017/09/09"
        ' gives the year "106", the date "1060909" and the term "09-10". Tax is the total minus
        ' sales, which is 0 for the sample.
        GetInvDate(lsDate, lsYear, lsInvDate)
        ldTotalAmt = ValFS(lsFInvAmt)
        ldSalesAmt = ValFS(lsFInvTotal)
        ldTax = ldTotalAmt - ldSalesAmt

        lsSMonth = GetInvTerm(lsDate)
        lsInvTime = RightFS(lsTime, 8)

        lsFCust = "00000000"

        lo2 = New com.tradevan.qrutil.QREncrypter()
        ' The QREncrypter call returns the header of the first QR code, built from the invoice
        ' number, the ROC date, the time with colons removed, the random code, the amounts, the
        ' buyer, the fixed "00000000" field, the seller id twice and the AES key.
        lsArray = lo2.QRCodeINV(lsInvNo, lsInvDate, lsInvTime.Replace(":", ""), lsRandomCode, ldSalesAmt, ldTax, ldTotalAmt, lsBuyerNo, lsFCust, Head1, Head1, lsAESKey)

        ' "icount" is a marker. It is replaced below with the number of items actually placed in
        ' the two QR codes, while the next field holds the total item count.
        lsArray = lsArray & ":" & "**********" & ":icount:" & lsQRData2.Count & ":" & "1" & ":"

        ilQRByteLen = 96
        liQRLen2 = 2
        ilQRCount = 0
        ilQRCount2 = 0
        ilRet = 0
        lsItem2 = "**"
        liLen = 0

        Dim lsData As String
        ' Each item counts as its UTF-8 byte length plus 5. The first QR code takes items while
        ' the running total stays under 125, starting from 96. Because the total keeps growing
        ' even for items it rejects, every item after the first misfit goes to the second QR code,
        ' which starts at 2 and takes items while under 130. Example: "餐飲費:1:100:" is 9+7 = 16
        ' bytes, so 96+21 = 117 puts it in the first QR code.
        For Each lsData In lsQRData2
            liLen = Encoding.UTF8.GetByteCount(lsData) + 5
            ilQRByteLen = ilQRByteLen + liLen
            If ilQRByteLen < 125 Then
                lsArray = lsArray & lsData
                ilQRCount += 1
            Else
                liQRLen2 = liQRLen2 + liLen
                If liQRLen2 < 130 Then
                    lsItem2 = lsItem2 & lsData
                    ilQRCount2 += 1
                End If
            End If
        Next
        ilRet = ilQRCount + ilQRCount2

        lsArray = lsArray.Replace("icount", CStr(ilRet))

        lsPrintData = ""
        lsPrintData = lsPrintData & PEC_SelectPageMode
        lsPrintData = lsPrintData & PEC_SelectAlignCenter

        mvInvEPrintLogo = UCase(GetSetting("BK3", "IP", "chkInvEPrintLogo", ""))
        If mvInvEPrintLogo = "Y" Then
            lsPrintData = lsPrintData & PEC_PrintNvImage
            lsPrintData = lsPrintData & PEC_SelectFontBoldMode
            lsPrintData = lsPrintData & PEC_SelectGlobalFontW2H2
        Else
            lsPrintData = lsPrintData & PEC_SelectFontBoldMode
            lsPrintData = lsPrintData & PEC_SelectGlobalFontW2H2
            lsPrintData = lsPrintData & Head0 & vbNewLine
        End If

        lsPrintData = lsPrintData & "電子發票證明聯" & vbNewLine
        lsPrintData = lsPrintData & PEC_PaperFeed12Dots
        lsPrintData = lsPrintData & PEC_SelectGlobalFontW2H2
        lsPrintData = lsPrintData & lsYear & "年" & lsSMonth & "月" & vbNewLine
        lsPrintData = lsPrintData & PEC_PaperFeed12Dots
        ' The term line joins the ROC year and the two-month range, for example "106年09-10月". The
        ' invoice number prints as its first two characters, a dash, and the rest from the third
        ' character onward.
        lsPrintData = lsPrintData & LeftFS(lsInvNo, 2) & "-" & Mid(lsInvNo, 3) & vbNewLine
        lsPrintData = lsPrintData & PEC_PaperFeed12Dots
        lsPrintData = lsPrintData & PEC_SelectAlignLeft
        lsPrintData = lsPrintData & PEC_SelectGlobalFontW1H1
        lsPrintData = lsPrintData & PEC_CancelFontBoldMode
        If lsBuyerNo <> "" Then
            lsPrintData = lsPrintData & Replace(lsDate, "/", "-") & " " & lsInvTime & "  格式 25" & vbNewLine
        Else
            lsPrintData = lsPrintData & Replace(lsDate, "/", "-") & " " & lsInvTime & vbNewLine
        End If
        lsPrintData = lsPrintData & "隨機碼 " & lsRandomCode & FixLenRight("總計:" & lsFInvAmt, 18) & vbNewLine
        If lsBuyerNo <> "" Then
            lsPrintData = lsPrintData & "賣方" & Head1 & "       買方:" & lsBuyerNo & vbNewLine
        Else
            lsPrintData = lsPrintData & "賣方" & Head1 & vbNewLine
        End If

        ' Takes the last two characters of the term as the term end month. Example: "106", "10",
        ' "AB12001688" and "9876" give the barcode "10610AB120016889876".
        lsBarCode = lsYear & RightFS(lsSMonth, 2) & lsInvNo & lsRandomCode
        lsPrintData = lsPrintData & PEC_SelectAlignCenter
        lsPrintData = lsPrintData & PEC_SelectBarCodeWidthDot1
        lsPrintData = lsPrintData & PEC_SelectBarCodeHighDot48
        lsPrintData = lsPrintData & PEC_PrnBarCode39EndByNull
        lsPrintData = lsPrintData & lsBarCode
        lsPrintData = lsPrintData & PEC_PrnBarCode39EndByNullEND
        lsPrintData = lsPrintData & PEC_PaperFeed12Dots

        lsPrintData = lsPrintData & PEC_SelectQrCodeVersion6
        lsPrintData = lsPrintData & PEC_SelectQrCodeSize3Dot
        lsPrintData = lsPrintData & PEC_SelectQrCodeErrorCorrectionLevelL

        PortPut(piPort, lsPrintData)
        lsPrintData = PEC_SelectAlignLeft
        lsPrintData = lsPrintData & Chr(27) & Chr(92) & Chr(21) & Chr(0)

        PortPut(piPort, lsPrintData)
        lsPrintData = PEC_QrCodeDataStoreLeading
        lsPrintData = lsPrintData & lsArray
        ' The text is encoded as UTF-8 so that the length matches the bytes actually sent. Bytes 3
        ' and 4 are overwritten with the count of bytes after the first five, low byte first.
        ' Example: 205 bytes in total become 200 and 0.
        aryByte = System.Text.Encoding.UTF8.GetBytes(lsPrintData)

        aryByte(3) = (aryByte.Length - 5) And 255
        aryByte(4) = (aryByte.Length - 5) >> 8

        PortPut(piPort, aryByte)
        lsPrintData = PEC_QrDataPrint
        PortPut(piPort, lsPrintData)

        ' The paper is fed back before the second QR code is stored, so that it prints in the same
        ' page area as the first QR code. Its length bytes are patched the same way before
        ' sending.
        lsPrintData = Chr(27) & Chr(92) & Chr(0) & Chr(1)
        lsPrintData = lsPrintData & PEC_PaperBackFeed100Dots
        lsPrintData = lsPrintData & PEC_PaperBackFeed32Dots
        PortPut(piPort, lsPrintData)
        lsPrintData = PEC_QrCodeDataStoreLeading
        lsPrintData = lsPrintData & lsItem2
        aryByte = System.Text.Encoding.UTF8.GetBytes(lsPrintData)

        aryByte(3) = (aryByte.Length - 5) And 255
        aryByte(4) = (aryByte.Length - 5) >> 8
        PortPut(piPort, aryByte)
        lsPrintData = ""
        lsPrintData = lsPrintData & PEC_QrDataPrint
        lsPrintData = lsPrintData & PEC_PrintAndCancelPageMode

        PortPut(piPort, lsPrintData)

        lsPrintData = ""
        lsPrintData = lsPrintData & PEC_SelectAlignLeft
        lsPrintData = lsPrintData & "退費憑電子發票證明聯正本辦理" & vbNewLine
        lsPrintData = lsPrintData & PEC_FeedPartialCut1

        PortPut(piPort, lsPrintData)

        llOK = True

Exit_Proc:
        On Error Resume Next
        PortClose(piPort)
        PrintByWPT810 = llOK
        Exit Function
Err_Proc:
        ErrorProc("PrintByWPT810")
        GoTo Exit_Proc
    End Function

    Private Function RemoveQRCodeChar(ByVal psItemName As String) As String
        ' Strips the colon, which separates the fields of a QR item, along with the other listed
        ' symbols from an item name. Example: "A:B【C】" becomes "ABC". With On Error Resume Next, a
        ' Nothing argument gives an empty result instead of raising an error.
        On Error Resume Next
        Dim lsDest As String
        lsDest = ""
        lsDest = psItemName.Replace(":", "").Replace("【", "").Replace("】", "").Replace("$", "").Replace("%", "").Replace("’", "").Replace("|", "")
        RemoveQRCodeChar = lsDest
        Exit Function
    End Function

    Private Function GetInvDate(psOPDate As String, ByRef psCYear As String, ByRef psInvDate As String) As Boolean
        ' psCYear becomes the ROC year, and psInvDate becomes that year followed by the month and
        ' day cut from positions 6 and 9. If the date cannot be converted, ErrorSave logs it, the
        ' function returns False and both ByRef values stay as they were.
        On Error GoTo Err_Proc
        Dim llOK As Boolean = False
        Dim liYear As Integer
        liYear = Year(CVDate(psOPDate)) - 1911
        psCYear = liYear
        psInvDate = psCYear & Mid(psOPDate, 6, 2) & Mid(psOPDate, 9, 2)
        llOK = True
Exit_Proc:
        On Error Resume Next
        GetInvDate = llOK
        Exit Function
Err_Proc:
        ErrorSave("GetInvDate", "")
        GoTo Exit_Proc
    End Function

    Private Function GetInvTerm(psOPDate As String) As String
        ' Maps the month to its two-month range, for example 9 gives "09-10". A date that cannot
        ' be converted is logged and returns "".
        On Error GoTo Err_Proc
        Dim lsInvTerm As String = ""
        Dim liMonth As Integer
        liMonth = Month(CVDate(psOPDate))
        Dim lsTerm As String = ""
        Select Case liMonth
            Case 1 To 2
                lsTerm = "01-02"
            Case 3 To 4
                lsTerm = "03-04"
            Case 5 To 6
                lsTerm = "05-06"
            Case 7 To 8
                lsTerm = "07-08"
            Case 9 To 10
                lsTerm = "09-10"
            Case 11 To 12
                lsTerm = "11-12"
        End Select
        lsInvTerm = lsTerm
Exit_Proc:
        On Error Resume Next
        GetInvTerm = lsInvTerm
        Exit Function
Err_Proc:
        ErrorSave("GetInvTerm", "")
        GoTo Exit_Proc
    End Function

    Public Function PrintInv() As Boolean
        On Error GoTo Err_Proc
        Dim lsErrMsg As String = ""
        Dim lcProgName As String
        Dim lcMainProg As String

        ' ErrorCode starts at "9", so every early exit below leaves "9" with PrintInv returning
        ' False. Only a found output file sets it to "0".
        ErrorCode = "9"
        If CheckNo.Trim = "" Then
            ErrorMsg = _T("帳單號碼為空值", "")
            Exit Function
        End If
        ' Deletes any files left over from a previous run, so that an old output or error file
        ' cannot be mistaken for the result of this run.
        If FileExists(msInFile) Then
            System.IO.File.Delete(msInFile)
        End If
        If FileExists(msOutFile) Then
            System.IO.File.Delete(msOutFile)
        End If
        If FileExists(msErrFile) Then
            System.IO.File.Delete(msErrFile)
        End If
        'L.1......寫入卡機發票資訊檔
        If WriteFile() = False Then
            ErrorMsg = _T("無法寫入發票列印訊息", "")
            Exit Function
        End If

        'L.2......執行發票卡機
        lcProgName = "BKInvoice"
        lcMainProg = App.Path & "\" & lcProgName & ".exe"
        If FileExists(lcMainProg) = False Then
            ErrorMsg = _T("未安裝發票列印程式:" & lcMainProg, "")
            Exit Function
        End If

        StartProg(lcMainProg, "", 0)
        'L.3......確認發票列印完成
        Dim liChkCount As Integer = 1
        Do
            If FileExists(msErrFile) Then Exit Do
            If FileExists(msOutFile) Then Exit Do
            bmBase.Pause(0.1)
            DoEvents()
            liChkCount = liChkCount + 1
            If liChkCount > 60 Then Exit Do
        Loop
        '列印無誤
        If FileExists(msOutFile) Then
            ErrorCode = "0"
            PrintInv = True
            Exit Function
        End If
        '列印發生錯誤
        If FileExists(msErrFile) Then
            ReadErrFile()
        Else
            '應該可以擷取到錯誤訊息否則發票列印模組錯誤
            ErrorCode = "1"
            ErrorMsg = _T("發票列印模組錯誤", "")
        End If

        ' After a failure, BKInvoice.exe is force-killed if it is still running, so the next
        ' PrintInv does not start a second instance next to it.
        If IsProcessRunning(lcProgName) Then
            WriteLog(POSID & "-強制停止BKInvoice.exe")
            StartDoc("taskkill /F /IM BKInvoice.exe ", 0)
        Else
            WriteLog(POSID & "-BKInvoice.exe not running")
        End If
        PrintInv = False
        Exit Function
Exit_Proc:
        On Error Resume Next
        Exit Function
Err_Proc:
        ErrorSave("PrintInv", "")
        GoTo Exit_Proc
    End Function

    Private Function WriteFile() As Boolean
        On Error GoTo Err_Proc
        Dim lsData As String

        ' Writes the 18 fields in this fixed order, separated by "|". Note that the carrier code
        ' comes before the carrier type. Whatever reads msInFile must expect this order, and a
        ' value that contains "|" would shift every field after it. Any error makes the function
        ' return False.
        lsData = Me.CheckNo
        lsData = lsData & "|" & BNo
        lsData = lsData & "|" & CardNo
        lsData = lsData & "|" & VIPNo
        lsData = lsData & "|" & UCard_PayType
        lsData = lsData & "|" & ProcMsg
        lsData = lsData & "|" & INVE_SetInvAmt
        lsData = lsData & "|" & INVE_CarrierCode
        lsData = lsData & "|" & INVE_CarrierType
        lsData = lsData & "|" & INVE_LoveCode
        lsData = lsData & "|" & INV_UCARDMSG_1
        lsData = lsData & "|" & INV_UCARDMSG_2
        lsData = lsData & "|" & INV_UCARDMSG_3
        lsData = lsData & "|" & INVE_UCARDMSG_1
        lsData = lsData & "|" & INVE_UCARDMSG_2
        lsData = lsData & "|" & INVE_UCARDMSG_3
        lsData = lsData & "|" & INVE_UCARDMSG_4
        lsData = lsData & "|" & INVE_UCARDMSG_5
        WriteText(lsData, msInFile, Nothing)

        WriteFile = True
Exit_Proc:
        On Error Resume Next
        Exit Function
Err_Proc:
        ErrorSave("WriteFile", "")
        GoTo Exit_Proc
    End Function

    Private Function ReadErrFile() As Boolean
        On Error GoTo Err_Proc
        Dim lcOpenFile As System.IO.StreamReader = Nothing
        Dim fsString As String

        ' ErrorMsg is cleared first and then set only from the first line of the error file. If
        ' the file cannot be read, a fixed message is used instead.
        ErrorMsg = ""
        If bmBase.FileExists(msErrFile) = False Then Exit Function
        fsString = ""
        lcOpenFile = New System.IO.StreamReader(msErrFile, System.Text.Encoding.Default)
        fsString = lcOpenFile.ReadLine
        lcOpenFile.Close()
        DoEvents()
        ErrorMsg = fsString
        ReadErrFile = True
Exit_Proc:
        On Error Resume Next
        Exit Function
Err_Proc:
        ErrorProc("ReadErrFile")
        ErrorMsg = _T("無法取得列印發票時的錯誤訊息", "")
        GoTo Exit_Proc
    End Function

    Public Sub New()
        On Error GoTo Err_Proc
        Dim lcInvPrintPort As String = ""
        Dim lsPrintType As String = ""

        ' Defaults let the object print without any setup: COM1, an empty InvNO and the fixed
        ' RandomCode "1234". Because InvNO is empty, a PrintInvE call made straight after
        ' construction goes through setTestData.
        InvPrintPort = "COM1"
        InvPrintType = "T70E2"

        InvType = "2"
        InvNO = ""
        CheckNo = "1812310001"
        BNo = ""
        CardNo = ""
        VIPNo = ""
        ProcMsg = ""
        ErrorMsg = ""
        ErrorCode = ""
        Head0 = "範例商店"
        Head1 = "12345678"
        Head2 = "0212345678"
        Head3 = "台北市範例路1號"
        TblName = ""
        POSID = "001"
        InvDate = ""  '巿內電發票不過卡傳入後啟當日民國年月
        UserID = ""
        StoreID = ""
        Remark = ""
        Buyer = ""
        BottomLine1 = ""
        BottomLine2 = ""
        InvAmt = 0 'Decimal
        InvPreTaxAmt = 0 'Decimal
        NTAmt = 0 'Decimal
        DeductAmt = 0 'Decimal
        SCharge = 0 'Decimal
        Discount = 0 'Decimal
        TaxAdd = 0 'Decimal
        OrderAmt = 0 'Decimal
        Cash = 0 'Decimal
        Change = 0 'Decimal
        PrintCheckNTAmt = 0 'Decimal
        CarrierType = ""
        CarrierCode = ""
        LoveCode = ""
        RandomCode = "1234"
        PayType = ""

        INVE_SetInvAmt = ""

        INVE_CarrierType = ""
        INVE_CarrierCode = ""
        INVE_LoveCode = ""

        CCardNo = ""
        CCardRef = ""
        vCardNo = ""
        VCardRef = ""
        VCardBPoint = ""
        VCardBalPoint = ""
        PassportNo = ""

        'Ucard
        UCard_PayType = ""
        UCardBalance = ""
        INV_UCARDMSG_1 = ""
        INV_UCARDMSG_2 = ""
        INV_UCARDMSG_3 = ""
        mvInvE_QRKey = ""
        INVE_UCARDMSG_1 = ""
        INVE_UCARDMSG_2 = ""
        INVE_UCARDMSG_3 = ""
        INVE_UCARDMSG_4 = ""
        INVE_UCARDMSG_5 = ""
        InvE_UCardLine_1 = ""
        InvE_UCardLine_2 = ""
        InvE_UCardLine_3 = ""
        InvE_UCardLine_4 = ""
        InvE_UCardLine_5 = ""
        PageCount = 0
        piInvTailJump = 0
        piInvHeadSKip = 0
        RNo = 0
        HGONo = ""
        VIPInfo = ""
        INV_MKT_TEXT = ""

        ' Without gWorkDir, the three exchange files are placed in C:\APClient.
        If gWorkDir = "" Then
            msInFile = "C:\APClient\Inv_IN.txt"
            msOutFile = "C:\APClient\Inv_Out.txt"
            msErrFile = "C:\APClient\Inv_ERR.txt"
        Else
            msInFile = gWorkDir & "\Inv_IN.txt"
            msOutFile = gWorkDir & "\Inv_Out.txt"
            msErrFile = gWorkDir & "\Inv_ERR.txt"
        End If
        mcPLINES = 24
        mvUpdInvNo = ""
        ' Each checkbox setting is normalised to "Y" or "N", so a missing setting counts as "N".
        If GetSetting("BK3", "IP", "chkNoInvCopy", "") = "Y" Then
            mvChkNoInvCopy = "Y"
        Else
            mvChkNoInvCopy = "N"
        End If
        If GetSetting("BK3", "IP", "chkPrintTime", "") = "Y" Then
            mvChkPrintTime = "Y"
        Else
            mvChkPrintTime = "N"
        End If
        If GetSetting("BK3", "IP", "chkPrintStoreNo", "") = "Y" Then
            mvChkPrintStoreNo = "Y"
        Else
            mvChkPrintStoreNo = "N"
        End If
        If GetSetting("BK3", "IP", "chkNoUserID", "") = "Y" Then
            mvNoUserID = "Y"
        Else
            mvNoUserID = "N"
        End If
        ' With chkNoUserID set, UserID is replaced by the literal "USERID".
        If mvNoUserID = "Y" Then
            UserID = "USERID"
        End If
        If GetSetting("BK3", "IP", "chkNoRemark", "") = "Y" Then
            mvNoRemark = "Y"
        Else
            mvNoRemark = "N"
        End If
        If GetSetting("BK3", "IP", "chkNoBottomLine", "") = "Y" Then
            mvNoBottomLine = "Y"
        Else
            mvNoBottomLine = "N"
        End If
        If GetSetting("BK3", "IP", "chkPrintTblName", "") = "Y" Then
            mvPrintTblName = "Y"
        Else
            mvPrintTblName = "N"
        End If
        ' An empty total-description setting falls back to "消費合計". PrintInvE reads the same
        ' setting again itself and uses its own fallback, "餐飲費".
        mvInvTotalDscp = Trim(GetSetting("BK3", "IP", "txtInvTotalDscp", ""))
        If mvInvTotalDscp = "" Then
            mvInvTotalDscp = "消費合計"
        End If
        mvInvE_QRKey = GetSetting("BK3", "IP", "QRCode", "")
Exit_Proc:
        On Error Resume Next

        Exit Sub
Err_Proc:
        ErrorProc("BKInvoice_New")
        GoTo Exit_Proc
    End Sub
End Class
End Module
