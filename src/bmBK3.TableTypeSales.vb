Imports FitsLibrary
Imports System.Windows.Forms
Imports ADODB
Imports System.Drawing.Printing
Imports System.Net.Sockets
Imports System.IO
Imports System.IO.Ports
Imports System.Text

Partial Module bmBK3
    Public Sub CalcTblType(pvOPDate As String, pvTblType As String, pFG As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic, _
                           ByRef pvSeqCount As Integer, _
                           ByRef pvCustTotal As Decimal,
                           ByRef pvSalesTotal As Decimal,
                           ByRef pvFreeAmt As Decimal,
                           ByRef pvService As Decimal,
                           ByRef pvDOAmt As Decimal,
                           ByRef pvDiscount As Decimal,
                           ByRef pvSalesNet As Decimal,
                           ByRef pvTax As Decimal,
                           ByRef pvPrePayAmt As Decimal, _
                           ByRef pvNIamt As Decimal, _
                           ByRef pvCheckAmt As Decimal,
                           ByRef pvCashamt As Decimal,
                           ByRef pvPayAmt1 As Decimal,
                           ByRef pvPayAmt2 As Decimal,
                           ByRef pvPayAmt3 As Decimal,
                           ByRef pvPayAmt4 As Decimal,
                           ByRef pvGiftVoucherAmt As Decimal,
                           ByRef pvMinAmtAdd As Decimal)
        Dim rs As FitsRS
        Dim RS2 As FitsRS
        Dim vAmt As Decimal
        Dim vCheckAmt As Decimal
        Dim vCashAmt As Decimal
        Dim vCustTotal As Integer
        Dim vDiscount As Decimal
        Dim vDOAmt As Decimal
        Dim vNIAmt As Decimal
        Dim vCheckNo As String
        Dim vItem As String
        Dim vService As Decimal
        Dim vSalesTotal As Decimal
        Dim vFreeOrderTotal As Decimal
        Dim vPrePayAmt As Decimal
        Dim vSalesNet As Decimal
        Dim vSeqCount As Integer
        Dim vTax As Decimal
        Dim vPayAmt1 As Decimal
        Dim vPayAmt2 As Decimal
        Dim vPayAmt3 As Decimal
        Dim vPayAmt4 As Decimal

        Dim vMinAmtAdd As Decimal
        Dim vGiftVoucherAmt As Decimal
        Dim vOrderPID As String
        Dim roW As Integer

        On Error GoTo ErrorHandler
        vSQL = "SELECT h.OrderPID, h.TblName, c.* ,  ti.TblType"
        vSQL = vSQL & " From ( Ocheck c Left Join Orderh h on c.CheckNo = h.CheckNo )"
        vSQL = vSQL & "     Left Join TblInfo ti  ON h.TblName = ti.TblName"
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "    AND c.DelMark <> 'X' "
        vSQL = vSQL & "    AND c.BillTIme <> '' "
        If pvTblType = "" Then
            vSQL = vSQL & "  AND (ti.TblType = '' or ti.TblType is NULL )"
        Else
            vSQL = vSQL & "  AND ti.TblType = " & QuotStr(pvTblType, False)
        End If
        vSQL = vSQL & "  order by c.CheckNo "
        rs = goFC.Execute(vSQL, 0)
        'Assume that:pvTblType ="" means 內用.
        Do While Not rs.EOF
            vCheckNo = rs!CheckNo & ""
            vOrderPID = rs!OrderPID & ""
            roW = pFG.FindRow(vCheckNo, 0, 0, False)
            If roW < 0 Then
                vItem = vCheckNo & vbTab & "1" & vbTab & vOrderPID
                pFG.AddItem(vItem)
                pFG.AutoSize(0, pFG.Cols - 1)
            Else
                pFG(roW, 1) = ValFS(pFG(roW, 1)) + 1
                pFG(roW, 2) = pFG(roW, 2) & "," & vOrderPID
                GoTo goNext
            End If
            vCustTotal = vCustTotal + ValFS(rs!CustTotal & "")
            vService = vService + ValFS(rs!Service & "")
            vCashAmt = vCashAmt + ValFS(rs!CashAmt & "")
            vPayAmt1 = vPayAmt1 + ValFS(rs!PayAmt1 & "")
            vPayAmt2 = vPayAmt2 + ValFS(rs!PayAmt2 & "")
            vPayAmt3 = vPayAmt3 + ValFS(rs!PayAmt3 & "")
            vPayAmt4 = vPayAmt4 + ValFS(rs!PayAmt4 & "")

            vCheckAmt = vCheckAmt + ValFS(rs!CheckAmt & "")
            vTax = vTax + ValFS(rs!Tax & "")
            vDiscount = vDiscount + ValFS(rs!Discount & "")

            '----
            vSQL = "SELECT Sum(i.Amt) as SumAmt "
            vSQL = vSQL & "  FROM ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(vCheckNo, False)
            vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
            vSQL = vSQL & "   AND i.ItemType <> 'NI' "
            vSQL = vSQL & "   AND i.Price >= 0 "
            RS2 = goFC.Execute(vSQL, 0)
            If Not RS2.EOF Then
                vAmt = ValFS(RS2!SumAmt & "")
                vSalesTotal = vSalesTotal + vAmt
            End If
            '---
            vSQL = "SELECT Sum(Qty * Price) as SumAmt "
            vSQL = vSQL & "  FROM ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(vCheckNo, False)
            vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
            vSQL = vSQL & "   AND i.ItemType <> 'NI' "
            vSQL = vSQL & "   AND ( i.Price > 0 And i.Amt = 0 ) "
            RS2 = goFC.Execute(vSQL, 0)
            If Not RS2.EOF Then
                vAmt = ValFS(RS2!SumAmt & "")
                vFreeOrderTotal = vFreeOrderTotal + vAmt
            End If
            vSQL = "Select Count(*) as SeqCount From OrderH "
            vSQL = vSQL & " Where CheckNo = " & QuotStr(vCheckNo, False)
            vSQL = vSQL & "   And OPDate = " & goFC.QuotDate(pvOPDate)
            RS2 = goFC.Execute(vSQL, 0)
            If Not RS2.EOF Then
                vSeqCount = vSeqCount + ValFS(RS2!SeqCount & "")
            End If
            '-----
            vSQL = "SELECT Sum(Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(vCheckNo, False)
            vSQL = vSQL & "   AND Price < 0  "
            vSQL = vSQL & "   AND RefKPType <> '' "
            RS2 = goFC.Execute(vSQL, 0)
            If Not RS2.EOF Then
                vAmt = ValFS(RS2!SumAmt & "")
                vDOAmt = vDOAmt + vAmt * -1
            End If
            'Caculate vSalesNet
            vSalesNet = vSalesTotal + vService - vDOAmt - vDiscount
            '------
            '----
            vSQL = "SELECT Sum(Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(vCheckNo, False)
            vSQL = vSQL & "   AND Price < 0  "
            vSQL = vSQL & "   AND (RefKPType is NULL or RefKPType = '' ) "
            vSQL = vSQL & "   AND not ( ItemName like " & QuotStr(_T("支出%", ""), False) & ") "
            RS2 = goFC.Execute(vSQL, 0)
            If Not RS2.EOF Then
                vAmt = ValFS(RS2!SumAmt & "")
                vPrePayAmt = vPrePayAmt + vAmt * -1
            End If
            '--

            vSQL = "SELECT Sum(i.Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(vCheckNo, False)
            vSQL = vSQL & "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
            vSQL = vSQL & "   AND i.Price >= 0 "
            RS2 = goFC.Execute(vSQL, 0)
            If Not RS2.EOF Then
                vAmt = ValFS(RS2!SumAmt & "")
                vNIAmt = vNIAmt + vAmt
            End If

            vSQL = "SELECT Sum(i.Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(vCheckNo, False)
            vSQL = vSQL & "   AND i.Price > 0"
            vSQL = vSQL & "   AND ( i.ItemName like " & QuotStr(_T("禮券%", ""), False)
            vSQL = vSQL & "        or i.ItemType = 'DC' )"
            RS2 = goFC.Execute(vSQL, 0)
            If Not RS2.EOF Then
                vAmt = ValFS(RS2!SumAmt & "")
                vGiftVoucherAmt = vGiftVoucherAmt + vAmt
            End If
goNext:
            rs.MoveNext()
        Loop

        pvSeqCount = vSeqCount
        pvCustTotal = vCustTotal
        pvSalesTotal = vSalesTotal
        pvFreeAmt = vFreeOrderTotal
        pvService = vService
        pvDOAmt = vDOAmt
        pvDiscount = vDiscount
        pvSalesNet = vSalesNet
        pvTax = vTax
        pvPrePayAmt = vPrePayAmt
        pvNIamt = vNIAmt
        pvCheckAmt = vCheckAmt
        pvCashamt = vCashAmt
        pvPayAmt1 = vPayAmt1
        pvPayAmt2 = vPayAmt2
        pvPayAmt3 = vPayAmt3
        pvPayAmt4 = vPayAmt4
        pvMinAmtAdd = vMinAmtAdd
        pvGiftVoucherAmt = vGiftVoucherAmt
        '---
Exit_Sub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("bmBK3_CalcTblType")
        GoTo Exit_Sub
        Resume Next
    End Sub
    Public Function LoadDDMenu(pvFileName As String, Optional pbSilent As Boolean = False) As Boolean
        Dim vReturn As Boolean
        Dim myReader As StreamReader
        Dim lineNo As Integer = 0
        Dim vLine As String
        Dim asData() As String
        Dim i1 As Integer
        Dim vCount As Integer
        Dim vTableName As String = ""
        Dim vFields As String
        Dim vSQL2 As String
        Dim vValues As String

        On Error GoTo ErrorHandler

        'if line start with =, then is filed instruction, full table filed. can't skipped
        'if line start with <, then is value instruction, full table value. can be skip
        vVAlues = ""
        vReturn = False
        vCount = 0
        vFields = ""
        vSQL2 = ""

        myReader = New StreamReader(pvFileName, System.Text.Encoding.Default)

        Do While Not myReader.EndOfStream
            vLine = myReader.ReadLine
            lineNo = lineNo + 1
            If LeftFS(vLine, 8) = "TABLECSV" Then
                vTableName = Mid(vLine, 10)
                vCount = 0
                goFC.SQL = "Delete from " & vTableName
                goFC.ExecuteCMD("", 0)

                vLine = myReader.ReadLine
                lineNo = lineNo + 1
                If Len(vLine) < 1 Then Exit Do
                asData = Split(vLine, ",")

                For i1 = 0 To UBound(asData)
                    If i1 = 0 Then
                        vFields = asData(0)
                    Else
                        vFields = vFields & "," & asData(i1)
                    End If
                Next
                '---
                Continue Do
            End If
            asData = Split(vLine, ",")
            For i1 = 0 To UBound(asData)
                If Len(asData(i1)) < 1 Then asData(i1) = "NULL"
                If LeftFS(asData(i1), 1) = "#" Then asData(i1) = Replace(asData(i1), "#", "'")
                If i1 = 0 Then
                    vValues = asData(i1)
                Else
                    vValues = vValues & "," & asData(i1)
                End If
            Next
            vCount = vCount + 1
            vSQL2 = "INSERT INTO " & vTableName
            vSQL2 = vSQL2 & " ( " & vFields & " ) "
            vSQL2 = vSQL2 & " Values ( " & vValues & " ) "
            goFC.ExecuteCMD(vSQL2, 0)
        Loop

        vReturn = True
Exit_Sub:
        On Error Resume Next
        myReader.Close()
        LoadDDMenu = vReturn
        Exit Function
ErrorHandler:
        If lineNo < 1 Then
            ErrorProc("LoadDDMenu")
            GoTo Exit_Sub
        Else
            WriteLog("lineNo=" & lineNo & ":" & vSQL2)
            If pbSilent = True Then
                ErrorProc("LoadDDMenu")
                Resume Next
            Else
                ErrorProc("LoadDDMenu")
                GoTo Exit_Sub
            End If
        End If
        Resume Next
    End Function
    Public Function CheckAP7Auth(ByVal psAP7CID As String, ByRef psErrMsg As String) As Boolean
        Dim vReturn As Boolean
        Dim vString As String
        Dim vString2 As String
        Dim vString3 As String
        Dim vMCDateE As String
        Dim vDays As Integer
        Dim vDate As Date

        On Error GoTo ErrorHandler

        vReturn = False

        vString = ""
        If psAP7CID = "" Then
            vString3 = "NONO"
        Else
            vString3 = psAP7CID
            SaveSetting("AP7", "AP7CID", "NONO", "")
        End If
        vString2 = GetSetting("AP7", "AP7CID", vString3, "")
        If vString2 = "" Then  '->get trial days
            vString = _T("本機還沒有取得線上授權, 自動啟用試用模式", "")
            WriteLog(vString)

            vDays = 10
            vDate = DateAdd(DateInterval.Day, vDays, Date.Today)
            vString2 = FormatFS(vDate, gCalendar)
            SaveSetting("AP7", "AP7CID", vString3, vString2)
        Else
            vDays = DateDiff(DateInterval.Day, Date.Today, CVDate(vString2))
        End If
        '-->check vdays
        vString = _T("合約到期:", "") & vString2
        WriteLog(vString)
        If vDays > 30 Then '-->check membership
            vReturn = True
        Else
            Dim vErrMsg As String = ""
            vMCDateE = ""
            If CheckCustMCDateE(psAP7CID, vMCDateE, vErrMsg) Then
                If vMCDateE <> vString2 Then
                    vString2 = vMCDateE
                    SaveSetting("AP7", "AP7CID", vString3, vString2)
                    vDays = DateDiff(DateInterval.Day, Date.Today, CVDate(vString2))
                End If
            End If
            If vDays <= 0 Then
                vString = vString3 & vbCrLf & _T("授權使用期限結束", "") & ":" & vString2
                WriteLog(vString.Replace(vbCrLf, ""))
                frmMsg.ShowMsg(vString, "", False)
            Else
                If vDays <= 30 Then
                    vString = _T("授權使用期限還有:", "") & vDays & _T("天", "")
                    WriteLog(vString)
                    frmMsg.ShowMsg(vString, "", False)
                End If
                vReturn = True
            End If
        End If
Exit_Sub:
        On Error Resume Next
        CheckAP7Auth = vReturn
        Exit Function
ErrorHandler:
        ErrorProc("CheckAP7Auth")
        GoTo Exit_Sub
        Resume Next
    End Function
    Public Function GetInvLast(ByVal psFileName As String) As String
        Dim vReturn As String
        Dim myReader As StreamReader
        Dim vText As String
        Dim asText() As String

        On Error GoTo ErrorHandler

        vReturn = ""
        If FileExists(psFileName) Then
            myReader = New StreamReader(psFileName, System.Text.Encoding.Default)
            vText = myReader.ReadLine
            asText = Split(vText, ",")
            Dim vNextInvNo As Object = ""
            If UBound(asText) >= 1 Then
                vNextInvNo = Trim(asText(0))
            End If
            vReturn = vNextInvNo
        End If
Exit_Sub:
        On Error Resume Next
        myReader.Close()
        Return vReturn
ErrorHandler:
        ErrorProc("GetInvLast")
        GoTo Exit_Sub
        Resume Next
    End Function
    Public Function WriteInvLast(pvNextInvNo As String, pvLastInvNo As String, ByVal psFileName As String, Optional pvMaxInvNo As String = "") As Boolean
        Dim vReturn As Boolean
        Dim myWriter As StreamWriter
        Dim vText As String

        On Error GoTo ErrorHandler

        vReturn = False
        myWriter = New StreamWriter(psFileName, False, System.Text.Encoding.Default)

        vText = pvNextInvNo & "," & pvLastInvNo
        If pvMaxInvNo <> "" Then vText = vText & "," & pvMaxInvNo

        myWriter.WriteLine(vText)
        vReturn = True
Exit_Sub:
        On Error Resume Next
        myWriter.Close()
        Return vReturn
ErrorHandler:
        ErrorProc("WriteInvLast")
        GoTo Exit_Sub
        Resume Next
    End Function
    Public Function WriteInvE(ByVal psText As String, plsItems As List(Of String), ByVal psFileName As String) As Boolean
        Dim vReturn As Boolean
        Dim myWriter As StreamWriter

        On Error GoTo ErrorHandler

        vReturn = False
        myWriter = New StreamWriter(psFileName, False, System.Text.Encoding.Default)
        myWriter.WriteLine(psText)
        If gvInvE_D = "Y" Then
            For Each item As String In plsItems
                myWriter.WriteLine(trimInvEStr(item))
            Next
        End If

        vReturn = True
Exit_Sub:
        On Error Resume Next
        myWriter.Close()
        Return vReturn
ErrorHandler:

        ErrorProc("WriteInvE")
        GoTo Exit_Sub
        Resume Next
    End Function
    Public Function WriteInvE_Disc(ByVal psText As String, plsItems As List(Of String), ByVal psFileName As String) As Boolean
        Dim vReturn As Boolean
        Dim myWriter As StreamWriter

        On Error GoTo ErrorHandler

        vReturn = False
        myWriter = New StreamWriter(psFileName, False, System.Text.Encoding.Default)
        myWriter.WriteLine(psText)
        For Each item As String In plsItems
            myWriter.WriteLine(trimInvEStr(item))
        Next

        vReturn = True
Exit_Sub:
        On Error Resume Next
        myWriter.Close()
        Return vReturn
ErrorHandler:

        ErrorProc("WriteInvE_Disc")
        GoTo Exit_Sub
        Resume Next
    End Function
    Public Function trimInvEStr(ByVal str As String) As String
        Dim strResult As String
        On Error Resume Next
        Dim s As String = str
        For i As Integer = 0 To s.Length - 1
            Select Case s(i)
                Case """"c
                Case "'"c
                Case "&"c
                    strResult = strResult & "＆"
                Case "<"c
                    strResult = strResult & "＜"
                Case ">"c
                    strResult = strResult & "＞"
                Case Else
                    strResult = strResult & s(i)
            End Select
        Next
        Return strResult
    End Function
    Public Function CheckCustMCDateE(ByVal psAP7CID As String, ByRef psMCDateE As String, ByRef psErrMsg As String) As Boolean
        Dim vReturn As Boolean
        Dim vStream As NetworkStream
        Dim vErrMsg As String
        Dim bCheckSum As String
        On Error GoTo ErrorHandler
        vReturn = False
        vErrMsg = ""
        Dim myTCPClient As New System.Net.Sockets.TcpClient
        If Not SockConnect(myTCPClient, gsAP7Host, gsAP7Port, vErrMsg, 5) Then
            WriteLog("SockConnect Error:" & vErrMsg)
            vErrMsg = _T("無法連線到雲服務", "") & ":" & gsAP7Host & "/" & gsAP7Port
            WriteLog(vErrMsg)
            psErrMsg = vErrMsg
            GoTo Exit_Sub
        Else
            vStream = myTCPClient.GetStream()

            Dim vCMD As String
            vCMD = ""
            Dim sLLID As String
            If LLID = "GB" Then
                sLLID = LLID
            Else
                sLLID = "00"
            End If
            vCMD = "AP7SCUST_CHK" & sLLID
            vCMD = vCMD & psAP7CID
            vErrMsg = ""
            WriteLog("SendCMD:" & vCMD)
            bCheckSum = "Y"
            If Not SockSendRecv(vStream, vCMD, vErrMsg, bCheckSum, 30) Then
                vErrMsg = _T("連線錯誤, 回應", "") & ":" & vErrMsg
                WriteLog(vErrMsg)
                psErrMsg = vErrMsg
                GoTo Exit_Sub

            End If

            If Mid(vErrMsg, 13, 2) <> "00" Then
                vErrMsg = _T("主機回應錯誤:", "") & " " & vErrMsg
                WriteLog(vErrMsg)
                psErrMsg = vErrMsg
                GoTo Exit_Sub
            End If
            psMCDateE = Mid(vErrMsg, 15)
            vReturn = True
        End If
Exit_Sub:
        On Error Resume Next
        vStream.Close()
        myTCPClient.Close()
        CheckCustMCDateE = vReturn
        Exit Function
ErrorHandler:
        ErrorProc("CheckCustMCDateE")
        GoTo Exit_Sub
        Resume Next
    End Function
    Public Function CheckCustReg(ByVal psAP7CID As String, ByRef psReturnMsg As String) As Boolean
        Dim vReturn As Boolean
        Dim vStream As NetworkStream
        Dim vErrMsg As String
        Dim bCheckSum As String
        On Error GoTo ErrorHandler
        vReturn = True
        vErrMsg = ""
        Dim myTCPClient As New System.Net.Sockets.TcpClient
        If Not SockConnect(myTCPClient, gsAP7Host, gsAP7Port, vErrMsg, 30) Then
            WriteLog("SockConnect Error:" & vErrMsg)
            vErrMsg = _T("無法連線到雲服務", "") & ":" & gsAP7Host & "/" & gsAP7Port
            WriteLog(vErrMsg)
            GoTo Exit_Sub
        Else
            vStream = myTCPClient.GetStream()

            Dim vCMD As String
            vCMD = ""
            Dim sLLID As String
            If LLID = "GB" Then
                sLLID = LLID
            Else
                sLLID = "00"
            End If
            vCMD = "AP7SCUST_CHK" & sLLID
            vCMD = vCMD & psAP7CID
            vErrMsg = ""
            WriteLog("SendCMD:" & vCMD)
            bCheckSum = "Y"
            If Not SockSendRecv(vStream, vCMD, vErrMsg, bCheckSum, 30) Then
                vErrMsg = _T("連線錯誤, 回應", "") & ":" & vErrMsg
                WriteLog(vErrMsg)
                psReturnMsg = vErrMsg
            Else
                If Mid(vErrMsg, 13, 2) <> "00" Then
                    vReturn = False
                    psReturnMsg = Mid(vErrMsg, 13)
                Else
                    psReturnMsg = Mid(vErrMsg, 15)
                End If
            End If
        End If
Exit_Sub:
        On Error Resume Next
        vStream.Close()
        myTCPClient.Close()
        Return vReturn
ErrorHandler:
        ErrorProc("CheckCustReg")
        GoTo Exit_Sub
        Resume Next
    End Function
End Module
