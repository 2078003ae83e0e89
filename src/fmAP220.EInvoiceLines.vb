' Rebuilds an electronic invoice's detail rows in the InvE table from the Invoice header, its
' OCheck bill and that bill's ORDERI sales lines. The rebuild also splits the total into taxable
' and tax-free amounts. The same form part sets up the screen: captions, buttons shown or hidden
' by parameters and user flags, and a 31-button month calendar. It also opens the log and error
' files when their labels are double-clicked. Shared form state such as goFC, vSQL, _buttonList
' and _currentDate links these routines. initForm builds the calendar buttons, and their clicks
' then set the processing date.
#Region "Imports....."
Imports System.Text
Imports System.Math
Imports System.Runtime.InteropServices
#End Region

Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

#Region "function/sub....."
  ''' <summary>
  ''' Returns True only when every step completes. An early Exit Function or a trapped error leaves
  ''' the default False. It reads the Invoice and OCheck rows, loads stored header lines, and adds
  ''' the header lines if none exist. It then rewrites the item lines from ORDERI, appends discount
  ''' lines, and finally stores InvPreTaxAmt and NTAmt.
  ''' </summary>
  Private Function checkSetInvE(psInvNo As String) As Boolean
    'return True 為成功
    On Error GoTo EH
    Dim liStartPos As Integer, llListNo As Long
    Dim lbNeedAdd As Boolean, lcWorkAmt As Decimal
    Dim vParam, loRS As FitsRS, loRSInvE As FitsRS
    Dim lcAmt As Decimal, lsAmt As String, lsPayType As String = ""
    Dim lsLineType As String, llAmt As String, lsLineText As String
    Dim lcInvAmt As Decimal, lcTotalAmt As Decimal
    Dim lsSaleDate As String, lsSaleDate2 As String, lsOpDate As String

    Dim liRow As Integer
    Dim lcQty As Decimal, lsDscp As String, lsItemName As String
    Dim vLines As New List(Of String), RowStr As String, lcQty2 As Decimal, lsOrderPID As String
    Dim lsRefKPtype As String, lsInvType As String, lcDiscount As Decimal, lcDiscount2 As Decimal
    Dim lcTax2 As Decimal, lcTax5 As Decimal, lcDiscTotal As Decimal, lcNTDisc As Decimal
    Dim lcOTDisc As Decimal, lcDisc As Decimal, lcItemTotalAmt As Decimal
    Dim lcTotalTaxN As Decimal, lcTotalTax2 As Decimal, lcTotalTax5 As Decimal
    Dim lcNTCount As Decimal, lsRemark As String, lcFree As Decimal
    Dim lcNoDiscount As Decimal, lsAPID As String
    Dim lcInvNoAmt2 As Decimal, lcInvNoAmt5 As Decimal, lcNTTotal As Decimal, lcOTTotal As Decimal
    Dim liMaxRowCnt As Integer, liTotalRowCnt As Integer
    Dim lsRandom As String
    Dim loRec As bmINVLib.InvE_EXT
    Dim lobjInvE As InvE
    Dim lsMsg As String, lbExist As Boolean, liListNo As Integer, lsInvBNo As String
    Dim lsPriceCap As String, lsBNo As String, lsPosID As String, lsStoreID As String
    Dim lcItemPrice As Decimal, llMod As Integer, llQty As Integer, llYN As Integer
    Dim lcPayAmt As Decimal, lcDiscAmt As Decimal, liPage As Integer, lsItemTypeA As String
    Dim lsItemCode As String, lsCodeDscp As String, lcCountA2 As Decimal, lcCountA5 As Decimal
    Dim lcTotalCountA As Decimal, lcTotalPromoA As Decimal, lcPromoAmt As Decimal, liTotalPage As Integer
    Dim lsDiff As String, llDiffCnt2 As Long, llDiffCnt5 As Long, lcDiff As Decimal
    Dim lcDiff2 As Decimal, lcDiff5 As Decimal, lbFound1 As Boolean, lsInvNoS2A1 As Object
    Dim lsItemType As String, lcItemPrice2 As Decimal, lcItemQty2 As Decimal, lcItemAmt2 As Decimal
    Dim lcPrice5 As Decimal, lcQty5 As Decimal, lcAmt5 As Decimal, lcAftTax2 As Decimal, lcAftTax5 As Decimal
    Dim lsUnitSUID As String, lbDisplay As Boolean
    lsMsg = ""

    ' Each field starts blank or zero, so anything not found later keeps that value.
    loRec = New bmINVLib.InvE_EXT
    loRec.InvDate = ""      '開票日期
    loRec.CheckNo = ""      '帳單號碼
    loRec.BNo = ""          '買方統編,
    loRec.FileDate = ""     'FTP日期, Y/M/D
    loRec.InvAmt = 0        '發票總額
    loRec.CardNo = ""       '消費者載具上的末4碼
    loRec.RandomCode = ""   '隨機碼
    loRec.CarrierType = ""      '消費者載具類別, 手機條碼為 3J0002
    loRec.CarrierCode = ""      '消費者載具編號,
    loRec.LoveCode = ""         '愛心碼
    loRec.PayType = ""          '付款方式 (Cash, Visa, Master, Card, JCB, IPASS, LinePay)
    loRec.SpecialAcctName = ""  '專案名稱,是指財政部通知的稅改事項,不是樓面的優待專案
    loRec.InvPreTaxAmt = 0      '銷售額
    loRec.TaxAmt = 0            '營業稅額 (一定是零)
    loRec.NTAmt = 0             '免稅銷售額 (這張發票的免稅商品總金額)

    'Step 1. 先取得發票檔銷售額, 營業稅額, 免稅額, 隨機碼, InvDate, BNo, FileDate...
    '==========================================================================
    vSQL = "Select * From Invoice Where InvNo = " & QuotStr(psInvNo, False)
    loRS = goFC.Execute(vSQL, 0)
    ' A missing invoice shows a self-closing message and returns False before anything is written.
    If loRS.EOF Then
      lsMsg = "查不到發票資料"
      frmMsg.ShowMsg(lsMsg, "", False) '顯示訊息畫面 (不用按繼續, 自已會消失)
      Exit Function
    End If

    loRec.InvDate = "" & loRS("InvDate")        'OPDate 2014/11/06
    loRec.CheckNo = "" & loRS("CheckNo")        '帳單號碼
    loRec.BNo = "" & loRS("BNo")
    loRec.FileDate = "" & loRS("FileDate")      'FTP日期, Y/M/D
    loRec.InvAmt = ValFS("" & loRS("InvAmt"))

    lsRemark = "" & loRS("Remark")              '使用 C/N
    lsStoreID = "" & loRS("StoreID")
    ' Only a remark that starts with "C/N:" and has more after it gives a card number. For
    ' "C/N:12345678" the card number is built from its last four characters, "5678".
    If LeftFS(lsRemark, 4) = "C/N:" And Len(lsRemark) > 4 Then
      loRec.CardNo = "卡號末四碼:" & RightFS(lsRemark, 4)
    End If

    loRec.PosID = "" & loRS("PosID")

    lbNeedAdd = False   '還沒發票明細資料
    vSQL = "Select * From InvE Where InvNo = " & QuotStr(psInvNo, False)
    ' Header lines sit at ListNo 0. When none exist, lbNeedAdd makes the method write the header
    ' block further down.
    vSQL = vSQL & " And ListNo < 1 "
    vSQL = vSQL & " Order By ListNo "
    loRSInvE = goFC.Execute(vSQL, 0)
    If loRSInvE.EOF Then
      lsMsg = "補上InvE發票明細:" & psInvNo
      WriteLog(lsMsg)
      lbNeedAdd = True    '需要補上發票明細資料
    End If


    vSQL = "Select * From OCheck Where CheckNo = " & QuotStr(loRec.CheckNo, False)
    loRS = goFC.Execute(vSQL, 0)
    If loRS.EOF Then
      lsMsg = "查不到帳單資料"
      frmMsg.ShowMsg(lsMsg, "", False) '顯示訊息畫面 (不用按繼續, 自已會消失)
      Exit Function
    End If

    lsPayType = "" & loRS("PayType")            '付款方式(1.Cash 2.Visa ...)

    lcPromoAmt = ValFS("" & loRS("Discount"))
    ' The mapping is: an empty PayType gives invoice type "1", PayType "1" gives "3", and any
    ' other value gives "5". This is stored as the InvPayType line only when the header is being
    ' added.
    Select Case lsPayType
      Case ""
        lsInvType = "1"     '外部發票
      Case "1"
        lsInvType = "3"     'Cash Free
      Case Else
        lsInvType = "5"     '內部發票
    End Select

    ' Stored header lines override the values taken from Invoice, for example InvAmt. The
    ' InvPreTaxAmt and NTAmt read here are replaced by the values computed near the end.
    Do While Not loRSInvE.EOF
      liListNo = ValFS("" & loRSInvE("ListNo"))
      lsLineType = "" & loRSInvE("LineType")
      lsLineText = "" & loRSInvE("LineText")
      If liListNo <= 0 Then
        Select Case lsLineType
          Case "Random": loRec.RandomCode = lsLineText
          Case "CarrierType": loRec.CarrierType = lsLineText
          Case "CarrierCode": loRec.CarrierCode = lsLineText
          Case "LoveCode": loRec.LoveCode = lsLineText
          Case "InvPayType": loRec.PayType = lsLineText
          Case "InvAmt": loRec.InvAmt = ValFS(lsLineText)
          Case "InvPreTaxAmt": loRec.InvPreTaxAmt = ValFS(lsLineText)
          Case "NTAmt": loRec.NTAmt = ValFS(lsLineText)
        End Select
      End If
      loRSInvE.MoveNext()
    Loop

    '為了Insert Data to InvE
    lobjInvE = New InvE
    lobjInvE.POSID = loRec.PosID
    lobjInvE.OPDate = loRec.InvDate
    lobjInvE.InvNo = psInvNo
    lobjInvE.Remark = ""
    lobjInvE.StoreID = lsStoreID

    ' One InvE object is reused for every header line, and only LineType and LineText change
    ' between AddNew calls. If any AddNew fails, the method exits with False and the rows already
    ' added stay in the table.
    If lbNeedAdd Then
      'Step 2. 新增發票明細資料
      'CheckNo
      lobjInvE.ListNo = 0
      lobjInvE.LineType = "CheckNo"
      lobjInvE.LineText = loRec.CheckNo
      If lobjInvE.AddNew(goFC) = False Then
        lsMsg = "add_InvE Error"
        frmMsg.ShowMsg(lsMsg, "", False) '顯示訊息畫面 (不用按繼續, 自已會消失)
        Exit Function
      End If

      lobjInvE.LineType = "PayType"
      lobjInvE.LineText = lsPayType
      If lobjInvE.AddNew(goFC) = False Then
        lsMsg = "add_InvE Error"
        frmMsg.ShowMsg(lsMsg, "", False) '顯示訊息畫面 (不用按繼續, 自已會消失)
        Exit Function
      End If

      lobjInvE.LineType = "InvPayType"
      lobjInvE.LineText = lsInvType
      If lobjInvE.AddNew(goFC) = False Then
        lsMsg = "add_InvE Error"
        frmMsg.ShowMsg(lsMsg, "", False) '顯示訊息畫面 (不用按繼續, 自已會消失)
        Exit Function
      End If

      lobjInvE.LineType = "InvAmt"
      lobjInvE.LineText = loRec.InvAmt
      If lobjInvE.AddNew(goFC) = False Then
        lsMsg = "add_InvE Error"
        frmMsg.ShowMsg(lsMsg, "", False) '顯示訊息畫面 (不用按繼續, 自已會消失)
        Exit Function
      End If

      'Random
      Dim lbytRnd(3) As Byte
      Dim loRng As New System.Security.Cryptography.RNGCryptoServiceProvider()
      loRng.GetBytes(lbytRnd)
      ' Four random bytes are read as an unsigned integer, reduced Mod 9999 and padded to four
      ' digits, so the code falls between 0000 and 9998. For example, 20000 Mod 9999 = 2, which
      ' gives "0002".
      loRec.RandomCode = Format(BitConverter.ToUInt32(lbytRnd, 0) Mod 9999UI, "0000")
      lobjInvE.LineType = "Random"
      lobjInvE.LineText = loRec.RandomCode
      If lobjInvE.AddNew(goFC) = False Then
        lsMsg = "add_InvE Error"
        frmMsg.ShowMsg(lsMsg, "", False) '顯示訊息畫面 (不用按繼續, 自已會消失)
        Exit Function
      End If

      ' Remark and BNO lines are written only when they have a value.
      If lsRemark <> "" Then
        lobjInvE.LineType = "Remark"
        lobjInvE.LineText = lsRemark
        If lobjInvE.AddNew(goFC) = False Then
          lsMsg = "add_InvE Error"
          frmMsg.ShowMsg(lsMsg, "", False) '顯示訊息畫面 (不用按繼續, 自已會消失)
          Exit Function
        End If
      End If

      If loRec.BNo <> "" Then
        lobjInvE.LineType = "BNO"
        lobjInvE.LineText = loRec.BNo
        If lobjInvE.AddNew(goFC) = False Then
          lsMsg = "add_InvE Error"
          frmMsg.ShowMsg(lsMsg, "", False) '顯示訊息畫面 (不用按繼續, 自已會消失)
          Exit Function
        End If
      End If
    End If

    ' Item lines (ListNo > 0), and near the end the InvPreTaxAmt and NTAmt lines at ListNo 0, are
    ' deleted and rewritten, so running this again duplicates neither. Other header lines are kept.
    vSQL = "Delete From InvE Where InvNo = " & QuotStr(psInvNo, False)
    vSQL = vSQL & " And ListNo > 0 "
    goFC.Execute(vSQL, 0)

    '取得銷售明細
    vSQL = "SELECT * "
    vSQL = vSQL & " From ORDERI i "
    vSQL = vSQL & " WHERE RefCheckNo =  " & QuotStr(loRec.CheckNo, False)  '2014/8/26 移至外層先取得, 因為排除NT, A1部份
    ' The sort order here fixes the ListNo order of the item lines written below.
    vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
    loRS = goFC.Execute(vSQL, 0)
    vLines.Clear()
    lcTotalAmt = 0
    lcNTTotal = 0
    lcAmt5 = 0
    lcInvNoAmt2 = 0
    liTotalPage = 0
    lcTotalTaxN = 0
    lcInvNoAmt5 = 0

    '2015/4/21 B06564-0 銷貨單金額與發票不符
    lsInvNoS2A1 = GetSetting("BK3", "IP", "chkInvNoS2A1", "")
    Do Until loRS.EOF
      lsItemName = "" & loRS("ItemName")
      lsRefKPType = "" & loRS("RefKPType")
      lsPriceCap = "" & loRS("PriceCap")
      lcItemPrice = ValFS("" & loRS("Price"))    '單價
      lcQty = ValFS("" & loRS("Qty"))
      lcAmt = ValFS("" & loRS("Amt"))

      '2016/11/30 外帳單上的品項為主
      If gvCustApp = "TALBEMEX" Then
        goFC.GetCodeDscp("KPType", lsRefKPType, lsDscp)
        If lsDscp <> "" Then
          lsItemName = lsDscp
        End If
      End If

      '2014/4/8 如果數量不是整數, 則改為數量1
      If lcQty <> Int(lcQty) Then
        lcQty = 1
        lcItemPrice = lcAmt
      End If
      '2014/4/18 如果價格不是整數, 則改為數量1
      If lcItemPrice <> Int(lcItemPrice) Then
        lcQty = 1
        lcItemPrice = lcAmt
      End If

      '2015/1/7 如果數量*單價 不等於 實際金額, 則改為數量1
      If lcItemPrice * lcQty <> lcAmt Then
        lcQty = 1
        lcItemPrice = lcAmt
      End If

      ' lcItemPrice2 keeps the price's original sign. A negative quantity becomes positive and the
      ' price is negated instead. For example, qty -2, price 30 becomes qty 2, price -30, named
      ' with "(退)".
      lcItemPrice2 = lcItemPrice
      If lcQty < 0 Then '負項
        lsItemName = lsItemName & "(退)"
        lcQty = lcQty * -1
        lcItemPrice = lcItemPrice * -1
      End If

      lsItemType = "" & loRS("ItemType")   '品項種類
      Select Case lsItemType
        Case "S2", "A1", "T1", "SX", "AN", "TN"
          '免開發票的服務費 / 100% 折扣的項目
          If lcAmt = 0 And lsInvNoS2A1 = "Y" Then
            GoTo NextRec
          End If
      End Select

      ' Lines with a negative original price write no InvE row. An IA line adds to lcNTTotal. Any
      ' other line subtracts its negative amount from lcAmt5, which raises lcAmt5, and lcAmt5
      ' later joins the bill discount.
      If lcItemPrice2 < 0 Then   '可以是免稅或應稅品項的溢收溢付

        If lsItemType = "IA" Then
          lcNTTotal = lcNTTotal + lcAmt
        Else
          lcAmt5 = lcAmt5 - lcAmt
        End If


        RowStr = lsItemName & "(" & lcItemPrice2 & "):" & lcQty & ":0: :0"
      Else
        If lsPriceCap <> "" Then
          lsItemName = lsItemName & "(" & lsPriceCap & ")"
        End If
        ' NT items only add to the tax-free total. Every other item adds its gross value to
        ' lcInvNoAmt5, the pool the taxable discount is capped by.
        If lsItemType = "NT" Then   '免稅品項
          lcTotalTaxN = lcTotalTaxN + lcAmt
          '2015/2/12
        Else

          lcInvNoAmt5 = lcInvNoAmt5 + (lcItemPrice * lcQty)   '2015/3/25 B06565-1 發票及總掃描金額異常

          ' With a buyer BNo, the unit price becomes pre-tax at 5%, rounded to 4 places: price 105
          ' gives 100. Nonzero lines then add price times qty to lcInvNoAmt2, the pre-tax sales
          ' total.
          If loRec.BNo <> "" Then
            '2016/3/3 增 ROUND
            lcItemPrice = Round(Val(lcItemPrice) / 1.05, 4)   '未稅單價 = 未稅金額 / 1.05
          End If

          If lcAmt <> 0 Then
            '2015/1/7
            lcInvNoAmt2 = lcInvNoAmt2 + (lcItemPrice * lcQty)
          End If

        End If
        ' The row format is name:qty:price:flag:amount, where flag is "NT" or a space, and a
        ' zero-amount line shows price 0. Without a BNo, qty 2, price 105, amount 210 gives
        ' "Tea:2:105: :210".
        RowStr = lsItemName & ":"
        RowStr = RowStr & lcQty & ":"
        If lcAmt = 0 Then
          RowStr = RowStr & lcAmt & ":"     '2014/12/16
        Else
          RowStr = RowStr & lcItemPrice & ":"      '2014/8/8 拿掉 loRec.BNo <> "" 的限制
        End If
        '2015/5/20 B06567-0 發票明細與掃描單不符
        If lsItemType = "NT" Then
          RowStr = RowStr & "NT"
        Else
          RowStr = RowStr & " "
        End If
        RowStr = RowStr & ":" & lcAmt

        lcTotalAmt = lcTotalAmt + lcAmt

        ' liTotalPage is the running ListNo. Items take 1 to n in query order, and the discount
        ' lines continue after them.
        liTotalPage = liTotalPage + 1
        lobjInvE.ListNo = liTotalPage
        lobjInvE.LineType = ""      '品項資料
        lobjInvE.LineText = RowStr
        If lobjInvE.AddNew(goFC) = False Then
          lsMsg = "add_InvE Error2"
          frmMsg.ShowMsg(lsMsg, "", False) '顯示訊息畫面 (不用按繼續, 自已會消失)
          Exit Function
        End If
        vLines.Add(RowStr)      '只有測試時用 20141117
      End If

NextRec:
      loRS.MoveNext()
    Loop

    '處理折扣
    lcDiscTotal = lcPromoAmt + lcAmt5  '可以先把總額算出來再扣掉免稅額


    If lcDiscTotal > 0 Then
      ' Example: a pool of 150 with a taxable gross of 100 writes a taxable discount of -100 and
      ' leaves 50 for the tax-free step.
      If lcDiscTotal <= lcInvNoAmt5 Then
        lcDisc = lcDiscTotal
        lcDiscTotal = 0
      Else
        lcDisc = lcInvNoAmt5
        lcDiscTotal = lcDiscTotal - lcInvNoAmt5
      End If
      liTotalPage = liTotalPage + 1
      lobjInvE.ListNo = liTotalPage
      lobjInvE.LineType = ""      '品項資料
      lcQty = 1
      lcItemPrice = lcDisc * -1
      '2015/1/7
      If loRec.BNo <> "" Then
        '2016/3/3 增 ROUND
        lcItemPrice = Round(Val(lcItemPrice) / 1.05, 4)
      End If
      lcInvNoAmt2 = lcInvNoAmt2 + (lcItemPrice * lcQty)

      ' This row has an empty flag field ("::"), not the space that item rows use. With a BNo, its
      ' price is also converted to pre-tax before being added to lcInvNoAmt2.
      RowStr = "應稅折抵:"
      RowStr = RowStr & lcQty & ":"
      RowStr = RowStr & lcItemPrice & ":"
      RowStr = RowStr & ":" & lcDisc * -1
      lobjInvE.LineText = RowStr
      If lobjInvE.AddNew(goFC) = False Then
        Exit Function
      End If
      vLines.Add(RowStr)  '第1種方法測試

      '處理免稅折扣
      If lcDiscTotal > 0 Then   '還有講的金額要處理
        '補上免稅的品項
        If lcDiscTotal <= lcTotalTaxN Then
          lcFree = lcDiscTotal
          lcDiscTotal = 0
        Else
          lcFree = lcTotalTaxN
          lcDiscTotal = 0
        End If
        If lcFree > 0 Then
          liTotalPage = liTotalPage + 1
          lobjInvE.ListNo = liTotalPage
          lobjInvE.LineType = ""      '品項資料
          lcQty = 1
          lcItemPrice = lcFree * -1
          lcTotalTaxN = lcTotalTaxN + lcItemPrice
          RowStr = "免稅折扣:"
          RowStr = RowStr & lcQty & ":"
          RowStr = RowStr & lcItemPrice & ":NT"
          RowStr = RowStr & ":" & lcFree * -1
          lobjInvE.LineText = RowStr
          If lobjInvE.AddNew(goFC) = False Then
            Exit Function
          End If
          vLines.Add(RowStr)  '第1種方法測試
        End If
      End If
    ElseIf lcDiscTotal < 0 Then
      liTotalPage = liTotalPage + 1
      lobjInvE.ListNo = liTotalPage
      lobjInvE.LineType = ""      '品項資料
      lcQty = 1
      lcItemPrice = lcDiscTotal * -1
      '2015/1/7
      If loRec.BNo <> "" Then
        '2016/3/3 增 ROUND
        lcItemPrice = Round(Val(lcItemPrice) / 1.05, 4)
      End If
      lcInvNoAmt2 = lcInvNoAmt2 + (lcItemPrice * lcQty)

      RowStr = "折抵溢收:"
      RowStr = RowStr & lcQty & ":"
      RowStr = RowStr & lcItemPrice & ":"
      RowStr = RowStr & ":" & lcDiscTotal * -1
      lobjInvE.LineText = RowStr
      If lobjInvE.AddNew(goFC) = False Then
        Exit Function
      End If
      vLines.Add(RowStr)  '第1種方法測試
    End If
    '2015/5/26
    lcInvNoAmt2 = Int(lcInvNoAmt2 + 0.5)
    '2015/5/26
    If gvCalAmtMode = "2" Then
      lcTotalTaxN = Int(lcTotalTaxN + 0.5)
    Else
      lcTotalTaxN = Int(lcTotalTaxN)
    End If
    '對正應稅及免稅的小數位
    If lcTotalTaxN = ValFS(loRec.InvAmt) Then
      lcInvNoAmt2 = lcTotalTaxN
    End If

    loRec.InvPreTaxAmt = lcInvNoAmt2
    loRec.NTAmt = lcTotalTaxN

    ' Only these two computed header lines are replaced, so the other ListNo 0 lines written
    ' earlier are kept.
    vSQL = "Delete From InvE Where InvNo = " & QuotStr(psInvNo, False)
    vSQL = vSQL & " And ListNo = 0 And (LineType = 'InvPreTaxAmt' Or LineType = 'NTAmt') "
    goFC.Execute(vSQL, 0)

    lobjInvE.ListNo = 0
    lobjInvE.LineType = "InvPreTaxAmt"
    lobjInvE.LineText = lcInvNoAmt2
    If lobjInvE.AddNew(goFC) = False Then
      Exit Function
    End If

    lobjInvE.ListNo = 0
    lobjInvE.LineType = "NTAmt"
    lobjInvE.LineText = lcTotalTaxN
    If lobjInvE.AddNew(goFC) = False Then
      Exit Function
    End If

    checkSetInvE = True

' The error path logs through ErrorProc and resumes at EX, so the function returns False.
EX:
    On Error Resume Next
    Exit Function
EH:
    ErrorProc("checkSetInvE")
    Resume EX
    Resume Next
  End Function

  ''' <summary>
  ''' Prepares the form. It disables the sizer and shows a wait cursor during setup, fills labels
  ''' and captions, and loads parameters. It builds the calendar and picks the visible tabs and
  ''' buttons. It restores the cursor and sizer on the normal path.
  ''' </summary>
  Private Sub initForm()
    'Purpose: 初始化form參數
    On Error GoTo EH
    Dim liRecCount As Integer
    Dim lORs As FitsRS, intI As Integer, lRepCnt As Integer, lsReprintData As String
    Dim liPOSID As Integer
    Dim lsAccessCode As String, lsICTYPE As String, lsSVCType As String
    Dim lsUPayType As String
    C1SizerLight1.Enabled = False
    Me.Cursor = Cursors.WaitCursor
    DoEvents()

    CheckIDE()
    Dim toolTip As New System.Windows.Forms.ToolTip()
    toolTip.SetToolTip(lblProgID, App.UpdateDate)

    'initial form
    '-----------------------------------------------
    Me.Text = ""
    initCaption(Me, False)   '初始化畫面所有Label的Caption
    lblDate.Text = Format(Date.Now, gCalendar) '日期顯示
    lblMode.Text = gUserID    '顯示USER是誰
    lblMsg.Text = msVER_ID  '顯示Ver
    WriteLog(lblProgID.Text & ": " & msVER_ID)

    Timer1.Interval = 1000
    Timer1.Enabled = False
    ' GetParamValue returns False when the parameter is absent, so the value defaults to 0.
    ' Otherwise Val turns the stored text into a number.
    If goFC.GetParamValue("LastDayUpdate", mvLastDayUpdate) = False Then
      mvLastDayUpdate = 0
    Else
      mvLastDayUpdate = Val(mvLastDayUpdate)
    End If

    If goFC.GetParamValue("LastModifyDay", mvLastModifyDay) = False Then
      mvLastModifyDay = 0
    Else
      mvLastModifyDay = Val(mvLastModifyDay)
    End If

    mvVoidTK = goFC.Param("VoidTK", "") 'use in frmTK, 是否每站自已要關自已電腦上的錢櫃

    ' InitDateGrid adds 31 new day buttons each time it runs. _currentDate is taken from gOPDate
    ' before SetCalendar is called.
    InitPageGrid()
    InitDateGrid()
    _currentDate = CVDate(gOPDate)
    SetCalendar()

    ' Tab 4 is always hidden. Tab 5 shows only when LLID is empty, and with gvInvE "Y" the
    ' e-invoice button panel replaces pnlInv01.
    TabPage.TabPages(4).TabVisible = False   '不顯示
    If LLID = "" Then         '沒有LogicLan ID 為後台
      TabPage.TabPages(5).TabVisible = True
      If gvInvE = "Y" Then
        pnlInv01.Visible = False
        pnlInvEButton.Visible = True
      End If
    Else
      TabPage.TabPages(5).TabVisible = False
    End If

    If goFC.GetParamValue("TKAPID", mvTKAPID) = False Then
      mvTKAPID = ""
    Else
      mvTKAPID = UCase(mvTKAPID)
    End If

    'TKAPID 小寫的意思 TK有額外功能(通用版不處理, 需求再加)
    Select Case mvTKAPID
      Case "12CM"
        cmdVoid12CM.Visible = True
    End Select

    '2016/6/29 銷貨單資料轉發票時, 要查出 PayType 的 Dscp, 來區別是 LINEPAY. 創科支付, IPASSMONEY 有分別是台新
    '要另一項指令不可同時執行 LINEPAY 的 LINEPay 與 LINE Pay 有兩種碼要處理
    '-------------------------------------
    vSQL = "SELECT Code, Dscp FROM xxCODE"
    vSQL = vSQL & " WHERE CodeType = 'PayType'"
    vSQL = vSQL & "   And (Dscp = 'LINEPAY' or Dscp = 'LINE Pay' or Dscp = 'LINECK' or Dscp = '創科支付')"
    lORs = goFC.Execute(vSQL, 0)
    ' Only the first matching code is kept in msLINEPAYCode. The LinePay void button follows
    ' whether that code is non-empty.
    If lORs.EOF = False Then
      msLINEPAYCode = "" & lORs("Code")
    End If
    If msLINEPAYCode <> "" Then
      cmdVoidLinePay.Visible = True
    Else
      cmdVoidLinePay.Visible = False
    End If

    vSQL = "SELECT Code, Dscp FROM xxCODE"
    vSQL = vSQL & " WHERE CodeType = 'PayType'"
    vSQL = vSQL & "   And Dscp = 'IPASSMONEY'"
    lORs = goFC.Execute(vSQL, 0)
    ' The IPASS void button is only ever shown here, never hidden.
    If lORs.EOF = False Then
      cmdVoidIPASS.Visible = True
    End If

    If goFC.GetParamValue("UPayType", lsUPayType) = False Then
      lsUPayType = "N"
    Else
      lsUPayType = UCase(lsUPayType)
    End If
    ' Users without the delete flag or update flag lose the matching groups of buttons.
    If gDFlag <> "Y" Then
      cmdDelete.Visible = False
      cmdDelORDERH.Visible = False
      cmdUpdateInvNo.Visible = False '2015/8/5
      cmdRemoveInvoice.Visible = False    '2015/08/07
      cmdReDoTxn.Visible = False '2015/8/18
    End If
    If gUFlag <> "Y" Then
      cmdUpdate.Visible = False
      cmdUpdateShift.Visible = False
      cmdUpdPayType.Visible = False
      cmdUpdCustTotal.Visible = False
      cmdVIPNo.Visible = False
      cmdInvDelMark.Visible = False '2017/1/25 C06335-0 新增發票失效原因
      cmdUpdateINVremark.Visible = False '2015/08/12
      cmdUpdateCardType.Visible = False   '2015/08/12
      cmdUpdateBNo.Visible = False '2015/8/18
    End If
    ' This runs after the rights checks. With e-invoicing on, it hides the manual invoice-number
    ' and remark editing buttons whatever the user's rights, and it loads the InvE backup folder
    ' setting.
    If gvInvE <> "" Or gvUseInvE = "Y" Then
      mvBackupDir = GetSetting("BK3", "IP", "InvE_Dir", "")
      cmdRemoveInvoice.Visible = False   '2015/08/07
      cmdUpdateInvNo.Visible = False '2015/8/10
      cmdUpdateInvNoMinus.Visible = False '2015/8/10
      cmdUpdateInvNoAdd.Visible = False '2015/8/10
      cmdInvNoAdd.Visible = False '2015/8/10
      cmdUpdateINVremark.Visible = False   '2015/08/12
      cmdUpdateCardType.Visible = False   '2015/08/12
    End If

    ChkGrpRightCode()   '非目前OPDate的資料, 如果沒有特別設定只能看

    ' Electronic ticket buttons appear only when SVCTYPE is set to a non-empty value.
    If bmADODB.GetParamValue("SVCTYPE", lsSVCType, Nothing) = False Then
      lsSVCType = ""
    Else
      lsSVCType = UCase(lsSVCType)
    End If

    '電子票證 2014/10/3
    If lsSVCType <> "" Then
      cmdVCardTXN82.Visible = True
      cmdVCardTXN85.Visible = True
    End If

    '===========================================
    Me.Cursor = Cursors.Default
    DoEvents()
    C1SizerLight1.Enabled = True
    SetDispPM(Me)

EX:
    On Error Resume Next
    Exit Sub
EH:
    ErrorProc("initForm")
    Resume EX
    Resume Next
  End Sub

  ''' <summary>
  ''' Opens the log file in a text viewer, or shows a message naming the missing file.
  ''' </summary>
  Private Sub lblDate_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblDate.DoubleClick
    On Error GoTo EH
    Dim strLine As String
    'Log也放進去 2015/4/7
    Dim lsFile As String = ""
    Dim lsErrMsg As String = ""

    If FileExists(gLOGFile) Then
      OpenTxtFile(gLOGFile)
    Else
      lsErrMsg = _T("沒找到檔案:", "") & gLOGFile '  啟動時建立
      DisplblMsg(lblMsg, lsErrMsg, 0)
    End If
EX:
    On Error Resume Next
    Exit Sub
EH:
    ErrorProc("lblDate_DoubleClick")
    Resume EX
    Resume Next
  End Sub

  ''' <summary>
  ''' Works like the date label's handler, but for the error file gERRFile.
  ''' </summary>
  Private Sub lblMode_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMode.DoubleClick
    On Error GoTo EH
    Dim strLine As String
    'Log也放進去 2015/4/7
    Dim lsFile As String = ""
    Dim lsErrMsg As String = ""

    If FileExists(gERRFile) Then
      OpenTxtFile(gERRFile)
    Else
      lsErrMsg = _T("沒找到檔案:", "") & gERRFile '  啟動時建立
      DisplblMsg(lblMsg, lsErrMsg, 0)
    End If
EX:
    On Error Resume Next
    Exit Sub
EH:
    ErrorProc("lblMode_DoubleClick")
    Resume EX
    Resume Next
  End Sub

  Private Sub InitDateGrid()
    On Error GoTo EH
    Dim lsFormCap As String = "", lsNote As String = ""
    Dim liStartY As Integer = 10
    Dim labels As List(Of Label)
    Dim i As Integer
    ' Each weekday label is centered in one seventh of the panel width. With a 700-pixel panel and
    ' a 40-pixel label, the third label (i = 2) gets Left = 200 + 50 - 20 = 230.
    Dim liWidth As Integer = Int(pnlCalendar.Width / 7)

    labels = New List(Of Label)
    labels.Add(lblWeekday1)
    labels.Add(lblWeekday2)
    labels.Add(lblWeekday3)
    labels.Add(lblWeekday4)
    labels.Add(lblWeekday5)
    labels.Add(lblWeekday6)
    labels.Add(lblWeekday7)
    For i = 0 To labels.Count - 1
      labels(i).Text = _T(labels(i).Text, "")
      labels(i).Left = i * liWidth + Int(liWidth / 2) - Int(labels(i).Width / 2)
      labels(i).Top = liStartY
    Next

    ' The buttons start hidden and are tracked in _buttonList. Their Tag is not set here, yet
    ' cmdDate_Click needs it to hold a date before a click.
    For i = 1 To 31
      Dim newButton = New Button()
      newButton.BackColor = Color.White
      newButton.FlatStyle = FlatStyle.Flat
      newButton.Text = i
      newButton.ForeColor = Color.Black
      newButton.Visible = False

      newButton.Font = New Font(newButton.Font.FontFamily, 24)
      _buttonList.Add(newButton)
      pnlCalendar.Controls.Add(newButton)

      AddHandler newButton.Click, AddressOf cmdDate_Click
      AddHandler newButton.MouseMove, AddressOf cmdDate_MouseMove
    Next

EX:
    On Error Resume Next
    Exit Sub
EH:
    ErrorProc("InitDateGrid")
    Resume EX
    Resume Next
  End Sub

  ''' <summary>
  ''' Has no error handler, so a Tag that CDate cannot convert raises an exception to the caller.
  ''' The chosen date is shown in gCalendar format.
  ''' </summary>
  Private Sub cmdDate_Click(sender As Object, e As EventArgs)
    _currentDate = CDate((TryCast(sender, Button)).Tag)
    txtProcDate.Text = FormatFS(_currentDate, gCalendar)
  End Sub
#End Region

End Class
