' Prints table-ordering slips on ESC/POS receipt printers. Each QR method opens a raw port with
' EP_Open and sends a reset, then centred double-size settings and the table label. It then sends
' a QR code whose payload is the MPOUrl parameter plus the URL-escaped table name, an optional
' PassCode and an OT= remark, and closes the port in its ErrProc block. A TagFansOpenCode value of
' Y diverts EscMPO_QRCode_MQR and PrintMPO_QRCode to PrintMPO_QRCode_Tagfans, which builds its
' query differently. PrintMPO_QRCode and the Tagfans variant close the raw port and then print
' extra text on the same device through the vsp control. CheckPrintQRCode decides from ORDERI rows
' whether an order batch calls for a QR slip.
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Slash-separated extra lines printed under the scan prompt by PrintMPO_QRCode and
    ''' PrintMPO_QRCode_Tagfans, only when MPO_PrintOpenMsg is empty; empty pieces, as from "a//b",
    ''' are skipped.
    ''' </summary>
    Dim msOpenQRCodeRemark$

    ''' <summary>
    ''' Prints one QR ordering slip for the open order given by pvOrderPid, with its open time read
    ''' from ORDERH, and ends with a feed and a cut. Unlike PrintMPO_QRCode, it reports a failed
    ''' port open through frmMsg rather than the log, and it builds the QR with ESC_QRCode_CMD
    ''' rather than the UTF-8 builder.
    ''' </summary>
    Sub EscMPO_QRCode_MQR(ByVal psPrinter As String, ByVal pvTblName$,
                    ByVal pvBNServPassCode$, ByVal pvHRemark$, ByVal pvOrderPid$)
        On Error GoTo ErrHandle
        Dim mnPort As IntPtr
        Dim msString As String
        Dim lRs As FitsRS
        Dim lsStr As String
        Dim lsOpenStr As String = ""
        Dim lsQRCode As String = ""
        Dim lsPrintDate As String, lsDate As String

        Dim lsPassCode As String, lsRemark As String
        ' TagFansOpenCode is upper-cased, so y and Y both divert to the Tagfans variant; a missing
        ' parameter keeps the normal path.
        If Not GetParamValue("TagFansOpenCode", lsOpenStr) Then
            lsOpenStr = ""
        Else
            lsOpenStr = UCase(lsOpenStr)
        End If
        Select Case lsOpenStr
            Case "Y"
                PrintMPO_QRCode_Tagfans(psPrinter, pvTblName, pvBNServPassCode, pvHRemark)
                ' Jumping to ErrProc skips everything below; the close calls there run under On
                ' Error Resume Next, so closing an unopened port or recordset raises nothing.
                GoTo ErrProc
        End Select

        If Not EP_Open(psPrinter, mnPort) Then
            lsStr = _T("出單機連線錯誤") & ":" & psPrinter
            frmMsg.ShowMsg(lsStr)
            GoTo ErrProc
        End If

        ' ESC @ resets the printer to its defaults, so settings left by an earlier job don't carry
        ' into this slip.
        msString = Chr(27) + "@"
        EP_Put(psPrinter, mnPort, msString)
        DoEvents()

        ' lsOpenStr is reused after the TagFansOpenCode check; when MPO_PrintOpenMsg is set, it
        ' adds one line below the scan prompt.
        If Not FitsDB.goFC.GetParamValue("MPO_PrintOpenMsg", lsOpenStr) Then
            lsOpenStr = ""
        End If

        Dim lsUrl As String
        If FitsDB.goFC.GetParamValue("MPOUrl", lsUrl) = False Then
            lsUrl = "http://192.168.1.101:3030/index.html"
        End If

        lsPassCode = pvBNServPassCode
        lsRemark = pvHRemark
        ' Print time is taken now as month/day plus hours:minutes, the same form used for the open
        ' time.
        lsPrintDate = FormatFS(Now, "MM/dd HH:mm")

        ' Only an order that is still open (opdate null, billtime empty) with this orderpid
        ' supplies the open time; with no match, lsDate stays unset and the open-time field prints
        ' empty.
        lsStr = "select filedate, userid from orderh"
        lsStr = lsStr & " where opdate is null"
        lsStr = lsStr & " and billtime = ''"
        lsStr = lsStr & " and orderpid = " & QuotStr(pvOrderPid)
        lRs = FitsDB.goFC.Execute(lsStr)
        If Not lRs.EOF Then
            lsDate = FormatFS(CVDate(lRs!Filedate & ""), "MM/dd HH:mm")
        End If

        msString = Chr(27) + "a" + Chr(1) '置中列印
        EP_Put(psPrinter, mnPort, msString)

        msString = Chr(27) + "!" + "0"
        EP_Put(psPrinter, mnPort, msString)

        msString = Chr(28) + "!" + Chr(12) '//倍寬倍高
        EP_Put(psPrinter, mnPort, msString)

        ' The table label prints while double width and height are active, followed by a blank
        ' line before the QR code.
        msString = "桌:" & pvTblName & vbLf & vbLf
        EP_Put(psPrinter, mnPort, msString)

        ' With MPOUrl U, table A 1, pass code 88 and remark OT=5, the payload is
        ' U?tblid=A%201&PassCode=88&OT=5. Only the table name is escaped, so the pass code and
        ' remark go in as given, and a remark not starting with OT= is left out.
        lsQRCode = lsUrl & "?tblid=" & Uri.EscapeDataString(pvTblName)
        If lsPassCode <> "" Then
            lsQRCode = lsQRCode & "&PassCode=" & lsPassCode
        End If
        If LeftFS(lsRemark, 3) = "OT=" Then
            lsQRCode = lsQRCode & "&" & lsRemark
        End If
        Dim msgQR() As Byte
        ' The QR command comes back as bytes and is sent as a byte array rather than as a string.
        msgQR = EPSON_TM.ESC_QRCode_CMD(50, 6, 49, (lsQRCode))
        EP_Put(psPrinter, mnPort, msgQR)

        ' LF ends the QR line, then ESC ! 0 here and FS ! 0 below cancel the enlarged modes, so
        ' the prompt and times print at normal size.
        msString = vbLf + Chr(27) + "!" + Chr(0)
        EP_Put(psPrinter, mnPort, msString)

        msString = Chr(28) + "!" + Chr(0) '//取消倍寬倍高
        EP_Put(psPrinter, mnPort, msString)

        msString = ("請用手機掃描我進行點餐" + vbCrLf)
        EP_Put(psPrinter, mnPort, msString)

        If lsOpenStr <> "" Then
            msString = (lsOpenStr & vbCrLf)
            EP_Put(psPrinter, mnPort, msString)
        End If

        msString = ("開桌時間:" & lsDate & "  印單時間:" & lsPrintDate & vbCrLf)
        EP_Put(psPrinter, mnPort, msString)

        msString = (" " & vbCrLf)
        EP_Put(psPrinter, mnPort, msString)

        msString = (Chr(27) + "d" + Chr(4)) ' //走紙4行
        EP_Put(psPrinter, mnPort, msString)

        msString = ((Chr(27) + "i" + Chr(1))) '//切紙半刀
        EP_Put(psPrinter, mnPort, msString)

        ' A final ESC @ leaves the printer in default mode for the next job.
        msString = (Chr(27) + "@")
        EP_Put(psPrinter, mnPort, msString)
        Pause(0.1)
' Every path, errors included, ends here: the port and recordset are closed with errors ignored.
ErrProc:
        On Error Resume Next
        EP_Close(psPrinter, mnPort)
        lRs.Close()
        Exit Sub
ErrHandle:
        ' The error is logged under this name, and control resumes at ErrProc so the port still
        ' gets closed.
        ErrorSave("frmTM88II_EscMPO_QRCode_MQR")
        Resume ErrProc
    End Sub
    'Demo 用
    Sub Print_Promo(ByVal psPrinter As String, ByVal psTKType As String)
        ' Demo slip: a reset, an optional extra command, a feed and a half cut.
        On Error GoTo ErrHandle
        Dim mnPort As IntPtr
        Dim msString, lsStr As String

        If Not EP_Open(psPrinter, mnPort) Then
            lsStr = _T("出單機連線錯誤") & ":" & psPrinter
            frmMsg.ShowMsg(lsStr)
            GoTo ErrProc
        End If
        msString = Chr(27) + "@"
        EP_Put(psPrinter, mnPort, msString)

        ' Only the UCC type sends the command built by GS_Open_Parenthesis_L_Fn69_CMD; any other
        ' type prints nothing but the reset, the feed and the cut.
        Select Case psTKType
            Case "UCC"
                EP_Put(psPrinter, mnPort, EPSON_TM.GS_Open_Parenthesis_L_Fn69_CMD(33, 32, 1, 1))
        End Select

        msString = (Chr(27) + "d" + Chr(4)) ' //走紙4行
        EP_Put(psPrinter, mnPort, msString)
        msString = ((Chr(27) + "i" + Chr(1))) '//切紙半刀
        EP_Put(psPrinter, mnPort, msString)
' The port is closed on every path, with errors ignored.
ErrProc:
        On Error Resume Next
        EP_Close(psPrinter, mnPort)
        Exit Sub
ErrHandle:
        ErrorSave("frmTM88II_Print_Promo")
        Resume ErrProc
    End Sub

    'check by OrderI
    Private Function CheckPrintQRCode(ByVal pvPrintDate As Object, ByVal pvOrderPID As Object, ByVal pvOrderTime As Object) As Boolean
        ' The result stays False unless a rule below sets it; an error also leaves False, because
        ' ErrorProc resumes at ErrProc.
        On Error GoTo ErrHandle
        CheckPrintQRCode = False
        Dim lRS As FitsRS

        ' An empty order time, or a batch that already has a print date, never calls for a QR
        ' slip.
        If pvOrderTime = "" Then
            GoTo ErrProc
        End If
        If pvPrintDate <> "" Then
            GoTo ErrProc
        End If

        ' With mvPrintOrderOpenItem empty or N, the slip is due only when no open ORDERI row of
        ' the order has another OrderTime. For example, with rows only at 18:00, checking 18:00
        ' counts 0 and gives True; after a second batch at 18:30, the same check counts 1 and
        ' gives False.
        Select Case mvPrintOrderOpenItem
            Case "", "N"
                vSQL = " SELECT Count(*) as ItemCount "
                vSQL = vSQL & " From ORDERI"
                vSQL = vSQL & " Where OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND OPDate Is Null"
                vSQL = vSQL & "   AND OrderTime <> " & QuotStr(pvOrderTime)
                lRS = FitsDB.goFC.Execute(vSQL)
                Dim llItemCount As Integer = ValFS(lRS!ItemCount & "")
                If llItemCount <= 0 Then
                    CheckPrintQRCode = True
                End If
            ' Any other setting requires this very batch to contain one of the two QRCODE點餐 items;
            ' a count of 1 or more gives True.
            Case Else
                vSQL = " SELECT Count(*) as ItemCount "
                vSQL = vSQL & " From ORDERI"
                vSQL = vSQL & " Where OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND OPDate Is Null"
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND ( itemname = 'QRCODE點餐' "
                vSQL = vSQL & "         OR itemname = 'QRCODE點餐-.' ) "
                lRS = FitsDB.goFC.Execute(vSQL)
                Dim llItemC As Integer = ValFS(lRS!ItemCount & "")
                If llItemC > 0 Then
                    CheckPrintQRCode = True
                End If
        End Select


ErrProc:
        On Error Resume Next
        lRS.Close()
        Exit Function
ErrHandle:
        ErrorProc("frmTM88_CheckPrintQRCode")
        Resume ErrProc
    End Function
    ''' <summary>
    ''' Prints the QR slip for a table through the raw port, then prints the open message, open
    ''' time, order and dining limits and mvSlipRemark3 as a second document through vsp on the same
    ''' printer. A printer that is missing or won't open is only written to the log.
    ''' </summary>
    Sub PrintMPO_QRCode(ByVal psPrinter As String, ByVal pvTblName$,
                    ByVal pvBNServPassCode$, ByVal pvHRemark$)
        On Error GoTo ErrHandle
        Dim mnPort As IntPtr
        Dim msString As String
        Dim lRs As FitsRS
        Dim lsStr As String
        Dim lsOpenStr As String = ""
        Dim lsQRCode As String = ""
        Dim lsUrl As String

        Dim lvFiledate As Object
        Dim lsUserID As String, lsLastOrderTime As Object
        Dim lsOpenTime As String, liTemp As Integer
        Dim lsOrderEndDiningTime As Object

        Dim mvOrderTime As Object
        Dim mvTemp As Object
        Dim i As Object
        Dim mvMaxDiningTime As Object
        Dim mvOrderEndDiningTime As Object
        Dim mvFontWidth As Object

        If Not GetParamValue("TagFansOpenCode", lsOpenStr) Then
            lsOpenStr = ""
        Else
            lsOpenStr = UCase(lsOpenStr)
        End If
        Select Case lsOpenStr
            Case "Y"
                PrintMPO_QRCode_Tagfans(psPrinter, pvTblName, pvBNServPassCode, pvHRemark)
                GoTo ErrProc
        End Select

        ' Installation is checked first, so a missing printer is logged instead of being opened.
        If IsPrinterInstalled(psPrinter) = False Then
            lsStr = _T("出單機未安裝") & ":" & psPrinter
            WriteLog(lsStr)
            GoTo ErrProc
        End If
        If Not EP_Open(psPrinter, mnPort) Then
            lsStr = _T("無法開啟") & ":" & psPrinter
            WriteLog(lsStr)
            GoTo ErrProc
        End If
        msString = Chr(27) + "@"
        EP_Put(psPrinter, mnPort, msString)

        ' Only an upper-case HTTP: prefix is lowered; an empty or missing MPOUrl falls back to a
        ' fixed default page.
        If FitsDB.goFC.GetParamValue("MPOUrl", lsUrl) = False Then
            lsUrl = ""
        Else
            lsUrl = lsUrl.Replace("HTTP:", "http:")
        End If
        If lsUrl = "" Then
            lsUrl = "http://203.0.113.37:3030/index.html"
        End If

        If Not FitsDB.goFC.GetParamValue("MPO_PrintOpenMsg", lsOpenStr) Then
            lsOpenStr = ""
        End If

        ' MPOQRAddLine gives the number of blank lines fed above the table label. For example, 2
        ' sends two LFs, while 0, a missing value or text that Val reads as 0 sends none.
        If Not FitsDB.goFC.GetParamValue("MPOQRAddLine", mvTemp) Then
            mvTemp = 0
        Else
            mvTemp = Val(mvTemp)
        End If

        ' MPO_MsgFontSize is the vsp font size for the second document, 12 when missing.
        If Not GetParamValue("MPO_MsgFontSize", mvFontWidth) Then
            mvFontWidth = 12
        Else
            mvFontWidth = Val(mvFontWidth)
        End If

        msString = Chr(27) + "a" + Chr(1) '置中列印
        EP_Put(psPrinter, mnPort, msString)
        msString = Chr(27) + "!" + "0"
        EP_Put(psPrinter, mnPort, msString)
        msString = Chr(28) + "!" + Chr(12) '//倍寬倍高
        EP_Put(psPrinter, mnPort, msString)
        If mvTemp > 0 Then
            For i = 1 To mvTemp Step 1
                msString = vbLf
                EP_Put(psPrinter, mnPort, msString)
            Next
        End If
        msString = _T("桌號: ") & pvTblName & vbLf & vbLf
        EP_Put(psPrinter, mnPort, msString)
        ' Same payload rules as EscMPO_QRCode_MQR: tblid is the escaped table name, then PassCode
        ' and any OT= remark as given.
        lsQRCode = lsUrl & "?tblid=" & Uri.EscapeDataString(pvTblName)
        If pvBNServPassCode <> "" Then
            lsQRCode = lsQRCode & "&PassCode=" & pvBNServPassCode
        End If
        If LeftFS(pvHRemark, 3) = "OT=" Then
            lsQRCode = lsQRCode & "&" & pvHRemark
        End If
        Dim msgQR() As Byte
        ' ESC_QRCode_UTF8 builds the QR command from the payload in UTF-8 form.
        msgQR = EPSON_TM.ESC_QRCode_UTF8(50, 6, 49, (lsQRCode))
        EP_Put(psPrinter, mnPort, msgQR)

        msString = vbLf + Chr(27) + "!" + Chr(0)
        EP_Put(psPrinter, mnPort, msString)
        msString = Chr(28) + "!" + Chr(0) '//取消倍寬倍高
        EP_Put(psPrinter, mnPort, msString)
        ' With no MPO_PrintOpenMsg, the raw slip carries the scan prompt, any msOpenQRCodeRemark
        ' lines and a feed. With a message, only a dashed rule prints here and the message goes
        ' into the vsp document below.
        If lsOpenStr = "" Then
            msString = _T("請用手機掃描我進行點餐") & vbLf
            EP_Put(psPrinter, mnPort, msString)
            If msOpenQRCodeRemark <> "" Then
                Dim lsSplit() As String, vx As Integer
                lsSplit = Split(msOpenQRCodeRemark, "/")
                For vx = 0 To UBound(lsSplit)
                    If lsSplit(vx) = "" Then Continue For
                    msString = lsSplit(vx) & vbLf
                    EP_Put(psPrinter, mnPort, msString)
                Next
            End If
            msString = (Chr(27) + "d" + Chr(6)) '兩行半
            EP_Put(psPrinter, mnPort, msString)
        Else
            msString = "------------------------------------" & vbLf
            EP_Put(psPrinter, mnPort, msString)
        End If
        ' The raw port is closed before vsp starts a document on the same printer; ErrProc closes
        ' it again with errors ignored.
        EP_Close(psPrinter, mnPort)
        Pause(0.1)
        '開桌日期時間
        lsStr = "select filedate, userid from orderh"
        lsStr = lsStr & " where opdate is null"
        lsStr = lsStr & " and billtime = ''"
        ' Unlike EscMPO_QRCode_MQR, the open order is found by table name; if several open orders
        ' share the table, the first row returned is used.
        lsStr = lsStr & " and tblname = " & QuotStr(pvTblName)
        lRs = FitsDB.goFC.Execute(lsStr)
        If Not lRs.EOF Then
            lvFiledate = lRs!Filedate & ""
            lsUserID = lRs!UserID & ""
        End If

        '開桌時間
        lsOpenTime = Format(CVDate(lvFiledate), "HH:mm")
        '加入最後可點餐之時間
        'A.設定開桌後 最後點餐時間 : BNS_MaxOrderTime (Minutes)
        'B.設定開桌後 用餐結束時間 : BNS_MaxDiningTime (Minutes)
        If Not FitsDB.goFC.GetParamValue("BNS_MaxOrderTime", mvMaxDiningTime) Then
            mvMaxDiningTime = ""
        End If
        ' Val turns the minutes text into a number. For example, a table opened at 18:00 with
        ' BNS_MaxOrderTime 90 gets a last order time of 19:30, while 0 or a missing parameter
        ' prints no such line.
        mvOrderTime = Val(mvMaxDiningTime)
        If mvOrderTime > 0 Then
            ' mvMaxDiningTime is reused to hold the computed time before it is formatted.
            mvMaxDiningTime = DateAdd(DateInterval.Minute, mvOrderTime, CDate(lvFiledate))
            lsLastOrderTime = Format(mvMaxDiningTime, "HH:mm")
            WriteLog("TblName:" & pvTblName & "/BNS_MaxOrderTime:" & mvOrderTime & "/開桌:" & lsOpenTime & "/最後點餐:" & lsLastOrderTime)
        Else
            lsLastOrderTime = ""
        End If

        If Not FitsDB.goFC.GetParamValue("BNS_MaxDiningTime", mvMaxDiningTime) Then
            mvMaxDiningTime = ""
        End If
        ' BNS_MaxDiningTime works the same way: 120 minutes after an 18:00 opening gives a dining
        ' end of 20:00.
        mvOrderEndDiningTime = Val(mvMaxDiningTime)
        If mvOrderEndDiningTime > 0 Then
            mvMaxDiningTime = DateAdd(DateInterval.Minute, mvOrderEndDiningTime, CDate(lvFiledate))
            lsOrderEndDiningTime = Format(mvMaxDiningTime, "HH:mm")
            WriteLog("TblName:" & pvTblName & "/BNS_MaxDiningTime:" & mvOrderEndDiningTime & "/用餐結束時間:" & lsOrderEndDiningTime)
        Else
            lsOrderEndDiningTime = ""
        End If

        ' The second document prints centred bold text at the configured font size, after the raw
        ' slip, on the same device.
        vsp.Device = psPrinter
        vsp.StartDoc()
        With vsp
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterBottom
            .FontName = "細明體"
            .FontSize = mvFontWidth
            .FontBold = True
            .LineSpacing = 110
            .SpaceBefore = 50
            If lsOpenStr <> "" Then
                ' A message containing / prints each piece on its own line, empty pieces included,
                ' unlike the msOpenQRCodeRemark loop, which skips them.
                If InStr(lsOpenStr, "/") > 0 Then
                    Dim lsSplit
                    lsSplit = Split(lsOpenStr, "/")
                    For liTemp = LBound(lsSplit) To UBound(lsSplit)
                        .CtlText = lsSplit(liTemp) & vbLf
                    Next
                Else
                    .CtlText = lsOpenStr + vbLf
                End If
            End If
            ' Adds vertical space between the open message and the time lines.
            .CurrentY = .CurrentY + 100
            ' When a dining end time is configured, it replaces the staff id on the open-time
            ' line.
            If lsOrderEndDiningTime <> "" Then
                .CtlText = ("開桌時間" & lsOpenTime & " 用餐結束時間" & lsOrderEndDiningTime) & vbCrLf
            Else
                .CtlText = ("開桌時間:" & lsOpenTime & " 人員:" & lsUserID) + vbCrLf
            End If
            If lsLastOrderTime <> "" Then
                .CtlText = ("最後可點餐時間 " & lsLastOrderTime & " 前") & vbCrLf
            End If
            ' mvSlipRemark3, when not empty, prints last after a small gap.
            If mvSlipRemark3 <> "" Then
                .CurrentY = .CurrentY + 100
                .CtlText = (mvSlipRemark3) + vbCrLf
            End If
        End With
        vsp.EndDoc()

' Reached on every path; the port and recordset are closed with errors ignored.
ErrProc:
        On Error Resume Next
        EP_Close(psPrinter, mnPort)
        lRs.Close()
        Exit Sub
ErrHandle:
        ErrorSave("frmTM88II_PrintMPO_QRCode")
        Resume ErrProc
    End Sub
    ''' <summary>
    ''' Prints the same two-part slip as PrintMPO_QRCode, except that the QR payload names the table
    ''' with tableName instead of tblid. The vsp part prints only the open message and
    ''' mvSlipRemark3, with no ORDERH lookup and no time lines.
    ''' </summary>
    Sub PrintMPO_QRCode_Tagfans(ByVal psPrinter As String, ByVal pvTblName$,
                    ByVal pvBNServPassCode$, ByVal pvHRemark$)
        On Error GoTo ErrHandle
        Dim mnPort As IntPtr
        Dim msString As String
        Dim lsStr As String
        Dim lsOpenStr As String = ""
        Dim lsQRCode As String = ""
        Dim lsUrl As String

        Dim liTemp As Integer
        Dim mvTemp As Object
        Dim i As Object
        Dim mvFontWidth As Object

        If IsPrinterInstalled(psPrinter) = False Then
            lsStr = _T("出單機未安裝") & ":" & psPrinter
            WriteLog(lsStr)
            GoTo ErrProc
        End If
        If Not EP_Open(psPrinter, mnPort) Then
            lsStr = _T("無法開啟") & ":" & psPrinter
            WriteLog(lsStr)
            GoTo ErrProc
        End If
        msString = Chr(27) + "@"
        EP_Put(psPrinter, mnPort, msString)

        If FitsDB.goFC.GetParamValue("MPOUrl", lsUrl) = False Then
            lsUrl = ""
        Else
            ' An MPOUrl beginning with GID= is treated as a bare query and placed after a fixed
            ' ordering page address; any other value is used as is, and an empty one falls back to
            ' the default page.
            If LeftFS(lsUrl, 4) = "GID=" Then
                lsUrl = "https://eat.tagfans.com/ai/?" & lsUrl
            End If
        End If
        If lsUrl = "" Then
            lsUrl = "http://203.0.113.37:3030/index.html"
        End If

        If Not FitsDB.goFC.GetParamValue("MPO_PrintOpenMsg", lsOpenStr) Then
            lsOpenStr = ""
        End If

        If Not FitsDB.goFC.GetParamValue("MPOQRAddLine", mvTemp) Then
            mvTemp = 0
        Else
            mvTemp = Val(mvTemp)
        End If

        If Not GetParamValue("MPO_MsgFontSize", mvFontWidth) Then
            mvFontWidth = 12
        Else
            mvFontWidth = Val(mvFontWidth)
        End If

        msString = Chr(27) + "a" + Chr(1) '置中列印
        EP_Put(psPrinter, mnPort, msString)
        msString = Chr(27) + "!" + "0"
        EP_Put(psPrinter, mnPort, msString)
        msString = Chr(28) + "!" + Chr(12) '//倍寬倍高
        EP_Put(psPrinter, mnPort, msString)
        If mvTemp > 0 Then
            For i = 1 To mvTemp Step 1
                msString = vbLf
                EP_Put(psPrinter, mnPort, msString)
            Next
        End If
        msString = _T("桌號: ") & pvTblName & vbLf & vbLf
        EP_Put(psPrinter, mnPort, msString)
        ' A MPOUrl starting with "GID=" becomes the query string of the Tagfans ordering page, so
        ' the table name is joined with "&"; a link with no query yet starts one with "?". GID=7
        ' and table A 1 give "...?GID=7&tableName=A%201".
        lsQRCode = lsUrl & If(InStr(lsUrl, "?") > 0, "&", "?") & "tableName=" & Uri.EscapeDataString(pvTblName)
        If pvBNServPassCode <> "" Then
            lsQRCode = lsQRCode & "&PassCode=" & pvBNServPassCode
        End If
        If LeftFS(pvHRemark, 3) = "OT=" Then
            lsQRCode = lsQRCode & "&" & pvHRemark
        End If
        Dim msgQR() As Byte
        ' The payload is encoded as UTF-8 by the same builder PrintMPO_QRCode uses.
        msgQR = EPSON_TM.ESC_QRCode_UTF8(50, 6, 49, (lsQRCode))
        EP_Put(psPrinter, mnPort, msgQR)

        msString = vbLf + Chr(27) + "!" + Chr(0)
        EP_Put(psPrinter, mnPort, msString)
        msString = Chr(28) + "!" + Chr(0) '//取消倍寬倍高
        EP_Put(psPrinter, mnPort, msString)
        ' Same split as in PrintMPO_QRCode: either the prompt plus remark lines and a feed, or
        ' just a dashed rule when an open message goes to the vsp part.
        If lsOpenStr = "" Then
            msString = _T("請用手機掃描我進行點餐") & vbLf
            EP_Put(psPrinter, mnPort, msString)
            If msOpenQRCodeRemark <> "" Then
                Dim lsSplit() As String, vx As Integer
                lsSplit = Split(msOpenQRCodeRemark, "/")
                For vx = 0 To UBound(lsSplit)
                    If lsSplit(vx) = "" Then Continue For
                    msString = lsSplit(vx) & vbLf
                    EP_Put(psPrinter, mnPort, msString)
                Next
            End If
            msString = (Chr(27) + "d" + Chr(6)) '兩行半
            EP_Put(psPrinter, mnPort, msString)
        Else
            msString = "------------------------------------" & vbLf
            EP_Put(psPrinter, mnPort, msString)
        End If
        ' The raw port is released before vsp prints on the same device.
        EP_Close(psPrinter, mnPort)
        Pause(0.1)

        vsp.Device = psPrinter
        vsp.StartDoc()
        With vsp
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterBottom
            .FontName = "細明體"
            .FontSize = mvFontWidth
            .FontBold = True
            .LineSpacing = 110
            .SpaceBefore = 50
            ' Each slash-separated piece of the open message gets its own line, empty ones
            ' included.
            If lsOpenStr <> "" Then
                If InStr(lsOpenStr, "/") > 0 Then
                    Dim lsSplit
                    lsSplit = Split(lsOpenStr, "/")
                    For liTemp = LBound(lsSplit) To UBound(lsSplit)
                        .CtlText = lsSplit(liTemp) & vbLf
                    Next
                Else
                    .CtlText = lsOpenStr + vbLf
                End If
            End If
            If mvSlipRemark3 <> "" Then
                .CurrentY = .CurrentY + 100
                .CtlText = (mvSlipRemark3) + vbCrLf
            End If
        End With
        vsp.EndDoc()

' No recordset is opened here, so only the port is closed, with errors ignored.
ErrProc:
        On Error Resume Next
        EP_Close(psPrinter, mnPort)
        Exit Sub
ErrHandle:
        ErrorSave("frmTM88II_PrintMPO_QRCode_Tagfans")
        Resume ErrProc
    End Sub

End Class
