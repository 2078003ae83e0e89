Option Strict Off
Option Explicit On

Imports C1.Win.C1FlexGrid
Imports System.IO

Partial Public Class fmAP209
    Inherits System.Windows.Forms.Form

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    Private Function CalCustPoint(ByVal pvOPDate As Object) As Boolean
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        On Error GoTo ErrorHandler

        Dim rsTemp As FitsRS
        CalCustPoint = False

        fgCust.Rows = 1
        Dim i As Integer

        Dim OPTotalAmt As Object
        Dim OPTotalPoint As Object
        Dim CustOSPoint As Object
        Dim OSAmt As Object
        Dim OSPoint As Object
        Dim TPoint As Object
        Dim CustLastOSPoint As Object
        Dim transdate As String
        Dim RePoint As Object

        Dim CustNo As Object
        Dim CustName As Object
        Dim FirstDate As Object

        Dim objVipPoint As New VIPPointI

        transdate = ""

        vSQL = "Select Rno , CustNo , CustName , FirstDate , '' as FA01 , '' as FA02 , TPoint From cust "
        vSQL = vSQL & " Where CustNo in (Select Distinct VipNo as CustNo From OCheck Where VIPNo <> '' "
        If transdate <> "" Then
            vSQL = vSQL & " And opDate > " & goFC.QuotDate(transdate)
        End If
        vSQL = vSQL & " ) "
        vSQL = vSQL & " Order by CustNo "

        GridFunc.FGLoad(fgCust, vSQL)
        If fgCust.Rows = 1 Then Exit Function

        For i = 1 To fgCust.Rows - 1
            TPoint = ValFS(fgCust(i, 6))
            OPTotalPoint = 0
            OPTotalAmt = 0
            FirstDate = fgCust(i, 3)
            CustNo = fgCust(i, 1)
            CustName = fgCust(i, 2)
            vSQL = "Select sum(Point) as TPoint From VipPointI"
            vSQL = vSQL & " Where VIPNo = " & QuotStr(CustNo)
            rsTemp = goFC.Execute(vSQL)
            RePoint = ValFS(rsTemp("TPoint") & "")
            OPTotalPoint = OPTotalPoint + RePoint

            vSQL = "Select * from vippointi "
            vSQL = vSQL & " Where vipno = " & QuotStr(CustNo)
            vSQL = vSQL & "   and itemtype = " & QuotStr(_T("結算"))
            vSQL = vSQL & " order by transdate desc "
            rsTemp = goFC.Execute(vSQL)
            If rsTemp.EOF Then
                transdate = ""
                CustLastOSPoint = 0
            Else
                transdate = rsTemp("TransDate") & ""
                CustLastOSPoint = ValFS(rsTemp("Point") & "")
            End If

            fgCust(i, 3) = transdate
            CustOSPoint = 0

            vSQL = "Select ( CheckAmt + DeductAmt ) as checkamt From Ocheck "
            vSQL = vSQL & " Where VIPNo = " & QuotStr(CustNo)
            If transdate <> "" Then
                vSQL = vSQL & " And opDate > " & goFC.QuotDate(transdate)
            End If
            rsTemp = goFC.Execute(vSQL)
            If rsTemp.EOF Then
                CustOSPoint = 0
            Else
                Do While Not rsTemp.EOF
                    OSAmt = ValFS(rsTemp("CheckAmt") & "")
                    OPTotalAmt = OPTotalAmt + OSAmt
                    RePoint = Int(OSAmt / gdVIPPointRate)
                    CustOSPoint = CustOSPoint + (RePoint)
                    rsTemp.MoveNext()
                Loop
            End If
            OPTotalPoint = OPTotalPoint + CustOSPoint
            If CustOSPoint <> 0 Then

                objVipPoint.ItemType = _T("結算")
                objVipPoint.Point = CustOSPoint
                objVipPoint.Remark = _T("上次結算:") & CustLastOSPoint & "(" & transdate & ")" & "/" & _T("總點數:") & OPTotalPoint
                objVipPoint.TransDate = pvOPDate
                objVipPoint.VIPName = CustName
                objVipPoint.VIPNo = CustNo
                If transdate = "" Then
                    If objVipPoint.AddNew(goFC) Then
                    Else
                        WriteAPLog(App.EXEName, _T("結算錯誤"), CustNo & "/" & CustName & ":" & pvOPDate)
                    End If
                Else
                    If CVDate(pvOPDate) > CVDate(transdate) Then
                        If objVipPoint.AddNew(goFC) Then
                        Else
                            WriteAPLog(App.EXEName, _T("結算錯誤"), CustNo & "/" & CustName & ":" & pvOPDate)
                        End If
                    End If
                End If
            End If
            fgCust(i, 4) = OPTotalPoint
            fgCust(i, 5) = OPTotalAmt
            lblMsg.Text = _T("客戶編號:") & CustNo & ", " & _T("期間消費:") & OPTotalAmt & ", " & _T("點數:") & OPTotalPoint

            DoEvents()
            If OPTotalPoint = TPoint Then Continue For
            vSQL = "Update Cust set TPoint = " & OPTotalPoint
            vSQL = vSQL & " , PointValidDate = " & goFC.QuotDate(gOPDate)
            If ValFS(gdVIPPointRate) = 1 Then
                vSQL = vSQL & " , TotalAmt = " & OPTotalPoint
            Else
                vSQL = vSQL & " , TotalAmt = " & OPTotalAmt
            End If
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " Where CustNo = " & QuotStr(CustNo)
            goFC.Execute(vSQL)
            DoEvents()
        Next i

        WriteAPLog(App.EXEName, _T("點數計算"), _T("日結後計算客戶點數完成"))
        CalCustPoint = True
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("fmAP209_CalCustPoint")
        Exit Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    End Function
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    Public Function ProcTCfile(ByVal pvTCFile As Object,
    Optional ByRef pvProcMsg As Object = "") As Boolean
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
        On Error GoTo ErrorHandler
        Dim vTCFile As String
        Dim vProcMsg As String
        Dim vSQL01 As String
        Dim sFileTxt As StreamReader
        Dim vLineNo As Integer
        Dim vLine As Object
        Dim iItemNameCol As Integer
        Dim j As Object
        Dim iTypeNameCol As Integer, iTypeNoCol As Integer, iCtrlFlagCol As Integer, iItemTypeCol As Integer
        Dim vTableName As String
        Dim vFldName As String
        Dim vFldValue As String
        Dim vTypeNo As Object
        Dim vMenuFlag As Object
        Dim vTypeName As Object
        Dim vFldData As Object
        Dim vCnt As Object
        Dim vName As Object
        Dim vErrCnt As Integer
        vCnt = 0
        vTableName = ""
        vFldName = ""
        vFldValue = ""
        ProcTCfile = False
        vTCFile = pvTCFile
        vProcMsg = _T("處理類別更新檔:") & vTCFile
        WriteAPLog(App.EXEName, _T("變價作業"), vProcMsg)
        sFileTxt = Nothing
        sFileTxt = New StreamReader(vTCFile, System.Text.Encoding.Default)

        iTypeNoCol = -1
        iCtrlFlagCol = -1
        iTypeNameCol = -1
        iItemNameCol = -1
        iItemTypeCol = -1
        vLineNo = 0
        Do Until sFileTxt.EndOfStream
            vLine = sFileTxt.ReadLine
            vLineNo = vLineNo + 1
            If LeftFS(vLine, 8) = "TABLECSV" Then
                vTableName = UCase$(Mid$(vLine, 10))
                vLine = sFileTxt.ReadLine
                vLineNo = vLineNo + 1
                iTypeNoCol = -1
                iCtrlFlagCol = -1
                iTypeNameCol = -1
                vFldData = Split(vLine, ",")
                For j = 0 To UBound(vFldData)
                    If Trim(vTableName$) = "MENUTYPE" Then
                        Select Case UCase(vFldData(j))
                            Case "TYPENO" : iTypeNoCol = j
                            Case "TYPENAME" : iTypeNameCol = j
                            Case "CTRLFLAG" : iCtrlFlagCol = j : Continue For
                        End Select
                    End If
                    If Trim(vTableName$) = "MENUITEM" Then
                        Select Case UCase(vFldData(j))
                            Case "ITEMNAME" : iItemNameCol = j
                            Case "ITEMTYPE" : iItemTypeCol = j
                        End Select
                    End If
                    If j = 0 Then
                        vFldName = vFldData(0)
                    Else
                        vFldName = vFldName & "," & vFldData(j)
                    End If
                Next j
                vLine = sFileTxt.ReadLine
                vLineNo = vLineNo + 1
            End If
            vFldData = Split(vLine, ",")
            If vTableName = "MENUTYPE" Then
                If iTypeNoCol = -1 Then
                    vProcMsg = _T("類別更新檔欄位名稱錯誤")
                    WriteAPLog(App.EXEName, _T("變價作業"), vProcMsg)
                    GoTo NormExit
                End If
                vCnt = vCnt + 1
                vTypeNo = vFldData(iTypeNoCol)
                If iTypeNameCol > -1 Then
                    vTypeName = UCase(UnQuot(vFldData(iTypeNameCol)))
                Else
                    vTypeName = ""
                End If
                vSQL01 = "Delete from menutype where typeno = " & vTypeNo
                goFC.Execute(vSQL01)
                vSQL01 = "Delete from menunote where typeno = " & vTypeNo
                goFC.Execute(vSQL01)
                vSQL01 = "Delete from menuitem where typeno = " & vTypeNo
                goFC.Execute(vSQL01)
                If vTypeName = "*DELETE*" Then Continue Do
            End If

            For j = 0 To UBound(vFldData)
                If Trim(vTableName$) = "MENUTYPE" Then
                    Select Case j
                        Case iCtrlFlagCol
                            Continue For
                    End Select
                End If
                If Len(vFldData(j)) < 1 Then vFldData(j) = "NULL"
                If LeftFS(vFldData(j), 1) = "#" Then
                    vFldData(j) = Replace(vFldData(j), "#", "'")
                End If
                If j = 0 Then
                    vFldValue = vFldData(0)
                Else
                    vFldValue = vFldValue & "," & vFldData(j)
                End If
            Next j
            vMenuFlag = ""
            If iItemTypeCol > -1 AndAlso iItemTypeCol <= UBound(vFldData) Then vMenuFlag = UnQuot(vFldData(iItemTypeCol))
            If vMenuFlag = "S1" Or vMenuFlag = "SN" Then
                vName = vFldData(iItemNameCol)
                vSQL01 = "Delete from menuitem where typeno > 10000 "
                vSQL01 = vSQL01 & " and remark = " & vName
                goFC.Execute(vSQL01)
                DoEvents()
            End If
            vSQL01 = "INSERT INTO " & vTableName
            vSQL01 = vSQL01 & " ( " & vFldName & " ) "
            vSQL01 = vSQL01 & " Values ( " & vFldValue & " ) "
            goFC.Execute(vSQL01)
        Loop
        vProcMsg = _T("異動類別數:") & " " & vCnt
        ProcTCfile = (vErrCnt = 0)
        GoTo NormExit
ErrorHandler:
        ErrorSave("ProcTCfile", "")
        vErrCnt = vErrCnt + 1
        If sFileTxt Is Nothing Then Resume NormExit
        Resume Next
NormExit:
        On Error Resume Next
        pvProcMsg = vProcMsg
        sFileTxt.Close()
        Exit Function
    End Function
End Class
