' Reverses ticket sales and ticket redemptions recorded on a check, against a ticket database on a
' host server. ConnectHostTK opens the module-level mCnt, and every private helper queries through
' it, so it must run before them. VoidTK connects, asks CheckTK to validate every ticket line, and
' only then loops the same orderi lines again to cancel each one. Each line's menuitem CtrlFlag
' decides the path: "TS" lines delete the ticket and shrink its batch header, and "TU" lines clear
' the usage fields. ChkTKRecord needs only the local database and reports whether a check has any
' ticket line.
Option Explicit On
Imports System.Math
Module bmTK
    ''' <summary>
    ''' Host ticket database connection shared by all private helpers. It is opened in ConnectHostTK
    ''' and closed and cleared at the end of VoidTK.
    ''' </summary>
    Dim mCnt As FitsConnection
    ''' <summary>
    ''' Host name read from the TKHost parameter on each connect.
    ''' </summary>
    Dim mvTKHost As String = ""
    ''' <summary>
    ''' Returns True only when TKHost is set and the new connection reports open. Any earlier
    ''' connection is closed first, so repeated calls never leave two connections held in mCnt.
    ''' </summary>
    Private Function ConnectHostTK() As Boolean
    On Error GoTo L1
        Dim vPort As String
        ConnectHostTK = False

        mvTKHost = FitsDB.goFC.get_Param("TKHost", "")
        If mvTKHost = "" Then
            Dim vMsg As String = _T("未設定票券主機(TKHost)", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L0
        End If

        If Not (mCnt Is Nothing) Then
            mCnt.Close()
            mCnt = Nothing
            DoEvents()
        End If

        '90解決DB獨立服務器後 其DB由5432改為34321
        If FitsDB.goFC.GetParamValue("TKHost_Port", vPort) = False Then
            ' 5432 is the standard PostgreSQL port, used when the TKHost_Port parameter is absent.
            vPort = "5432"
        End If
        Dim vCstr = ""
        vCstr = "DRIVER={PostgreSQL Unicode};DATABASE=BHQ;SERVER=" & mvTKHost & ";PORT=" & vPort & ";UID=IDSA;PWD=YOUR_PASSWORD;"
        ' The host values "S" and "(LOCAL)" switch to the store's own connection string from
        ' bmADODB instead of building a remote one.
        If mvTKHost = "S" Or mvTKHost = "(LOCAL)" Then
            vCstr = bmADODB.gCntStr
        End If

        mCnt = New FitsConnection(vCstr)

        If mCnt.IsOpen = False Then
            Dim vMsg As String = "無法連線到總部票券資料庫,票券作業不能作業"
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L0
        End If
        ConnectHostTK = True
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("bmTK_ConnectHostTK")
        Resume Next
    End Function


    '作廢銷售票券
    Public Function VoidTK(ByVal psCheckNo As String) As Boolean
    On Error GoTo L1
        Dim RS As FitsRS
        Dim RS1 As FitsRS
        Dim vCtrlFlag As String
        Dim psItemName As String
        Dim psTKNo As String
        Dim pdQty As Decimal
        Dim psRcdID As Decimal
        Dim vTypeNo As String
        Dim vRemark As String
        Dim vRemarks As String()
        Dim vSQL As String
        VoidTK = False

        If ConnectHostTK() = False Then GoTo L0
        If CheckTK(psCheckNo) = False Then GoTo L0

        vCtrlFlag = ""
        vSQL = "select * from orderi"
        vSQL = vSQL & " where refcheckno = " & QuotStr(psCheckNo, False)
        RS = FitsDB.goFC.ExecuteSet(vSQL)
        While Not RS.EOF
            psRcdID = ValFS(RS("rno") & "")
            pdQty = ValFS(RS("Qty") & "")
            psItemName = RS("ItemName") & ""
            vTypeNo = RS("TypeNo") & ""
            vRemark = RS("Remark") & ""
            vSQL = "select CtrlFlag from menuitem"
            vSQL = vSQL & " where typeno = " & QuotStr(vTypeNo, False)
            vSQL = vSQL & " and itemname = " & QuotStr(psItemName, False)
            RS1 = FitsDB.goFC.ExecuteSet(vSQL)
            If Not RS1.EOF Then
                vCtrlFlag = RS1("CtrlFlag") & ""
            Else
                vCtrlFlag = ""
            End If
            ' Lines with no menuitem match, or any flag other than "TS" or "TU", are skipped.
            Select Case vCtrlFlag
                Case "TS" '販賣票券
                    ' The ticket number is the text before the first "~" in Remark. An empty
                    ' Remark yields a one-element array holding "", and the helper then exits at
                    ' its empty-number check.
                    vRemarks = Split(vRemark, "~")
                    psTKNo = vRemarks(0)
                    '銷售票券作廢時，始可取消(票券還未用過)
                    cancel_SaleTK(psItemName, psTKNo, pdQty)
                Case "TU" '使用票券
                    vRemarks = Split(vRemark, "~")
                    psTKNo = vRemarks(0)
                    cancel_UseTK(psItemName, psTKNo, pdQty)
            End Select
            RS.MoveNext()
        End While
        VoidTK = True
L0:
        On Error Resume Next
        mCnt.Close()
        mCnt = Nothing
        Exit Function
L1:
        ErrorProc("bmTK_VoidTK")
        Resume Next
    End Function

    '銷售,使用票號的檢查,冊除動作
    Public Function ChkTKRecord(ByVal psCheckNo As String) As Boolean
    On Error GoTo L2
        Dim RS As FitsRS
        Dim RS1 As FitsRS
        Dim vCtrlFlag As String = ""
        Dim psItemName As String
        Dim pdQty As Decimal
        Dim psRcdID As Decimal
        Dim vTypeNo As String
        Dim vRemark As String
        Dim vSQL As String
        ChkTKRecord = False

        vSQL = "select * from orderi"
        vSQL = vSQL & " where refcheckno = " & QuotStr(psCheckNo, False)
        RS = FitsDB.goFC.ExecuteSet(vSQL)
        While Not RS.EOF
            psRcdID = ValFS(RS("rno") & "")
            pdQty = ValFS(RS("Qty") & "")
            psItemName = RS("ItemName") & ""
            vTypeNo = RS("TypeNo") & ""
            vRemark = RS("Remark") & ""
            vSQL = "select CtrlFlag from menuitem"
            vSQL = vSQL & " where typeno = " & QuotStr(vTypeNo, False)
            vSQL = vSQL & " and itemname = " & QuotStr(psItemName, False)
            RS1 = FitsDB.goFC.ExecuteSet(vSQL)
            If Not RS1.EOF Then
                vCtrlFlag = RS1("CtrlFlag") & ""
            Else
                vCtrlFlag = ""
            End If
            Select Case vCtrlFlag
                Case "TS" '販賣票券
                    If pdQty > 0 Then
                        ChkTKRecord = True
                        Exit While
                    End If
                Case "TU" '使用票券
                    If pdQty > 0 Then
                        ChkTKRecord = True
                        Exit While
                    End If
            End Select
            RS.MoveNext()
        End While
L1:
        On Error Resume Next
        Exit Function
L2:
        ErrorProc("bmTK_ChkTKRecord")
        Resume Next
    End Function

    '取消使用票券
    Private Sub cancel_UseTK(ByVal psItemName As String, ByVal psTKNo As String, ByVal pdQty As Decimal)
    On Error GoTo L1
        Dim tmpRS As FitsRS
        Dim vLog As String
        Dim vTKType As String
        Dim vItemName As String = psItemName
        Dim vCsno As String
        Dim vTKDateS As String
        Dim vTKDateU As String
        Dim vOldStoreID As String
        Dim vBatchNo As String
        Dim vTKAMT As Decimal '售價
        Dim vUstoreID As String
        ' Drops the last two characters before the xxCode lookup, so "ABC01" is looked up as
        ' "ABC". A name shorter than two characters makes Mid raise an error, which goes to
        ' ErrorProc.
        vItemName = Mid(vItemName, 1, Len(vItemName) - 2) '要把店名拿掉
        vCsno = ""
        vTKDateS = ""
        vTKDateU = ""
        vTKAMT = 0
        vOldStoreID = ""
        vBatchNo = ""
        vUstoreID = ""

        If psTKNo = "" Then Exit Sub
        If pdQty <= 0 Then Exit Sub

        mCnt.SQL = "Select * from xxCode "
        mCnt.SQL = mCnt.SQL & " Where upper(codetype) = 'TKTYPE' "
        mCnt.SQL = mCnt.SQL & " and Dscp = " & QuotStr(vItemName, False)
        tmpRS = mCnt.Execute("", 0)
        If Not tmpRS.EOF Then
            vTKType = tmpRS("Code") & ""
        End If

        vSQL = "select * from tk_i"
        vSQL = vSQL & " where tkno = " & QuotStr(psTKNo, False)
        vSQL = vSQL & " and tktype = " & QuotStr(vTKType, False)
        tmpRS = mCnt.ExecuteSet(vSQL)
        If Not tmpRS.EOF Then
            vCsno = tmpRS("Csno") & ""
            vBatchNo = tmpRS("TKBatch") & ""
            vTKAMT = ValFS(tmpRS("TKPrice") & "")
            vTKDateU = tmpRS("TKDateU") & ""
            vTKDateS = tmpRS("TKDateS") & ""
            vUstoreID = tmpRS("UstoreID") & ""
        Else
            GoTo L0
        End If

        ' An empty UstoreID means the ticket is not redeemed, so there is nothing to undo.
        If vUstoreID = "" Then
            GoTo L0
        End If

        '只刪tk_i的紀錄，Tk_h的紀錄等到儲值對帳、收款核銷對帳時再依庫存異動紀錄處理
        vSQL = " update tk_i set tkdateu = NULL "
        vSQL = vSQL & " , ustoreid = '' "
        vSQL = vSQL & " , CheckNo = '' "
        vSQL = vSQL & " , DelMark = '' "
        vSQL = vSQL & " , upddate = " & mCnt.GetDateString
        vSQL = vSQL & " where tkno = " & QuotStr(psTKNo, False)
        vSQL = vSQL & " and tktype = " & QuotStr(vTKType, False)
        mCnt.Execute(vSQL, 0)

        vLog = "取消核銷票號:" & psTKNo & " 批次號:" & vBatchNo & "/" & vCsno
        WriteLog(gPOSID & "_" & vLog)

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("cancel_UseTK")
        Resume Next
    End Sub

    '取消銷售票券
    Private Sub cancel_SaleTK(ByVal psItemName As String, ByVal psTKNo As String, ByVal psQty As Decimal)
    On Error GoTo L1
        Dim tmpRS As FitsRS
        Dim vLog As String
        Dim vTKType As String
        Dim vItemName As String = psItemName
        Dim vCsno As String
        Dim vTKDateS As String
        Dim vTKDateU As String
        Dim vOldStoreID As String
        Dim vBatchNo As String
        Dim vTKAMT As Decimal '售價
        Dim vUstoreID As String
        vCsno = ""
        vTKDateS = ""
        vTKDateU = ""
        vTKAMT = 0
        vOldStoreID = ""
        vBatchNo = ""
        vUstoreID = ""

        If psTKNo = "" Then Exit Sub
        If psQty <= 0 Then Exit Sub

        mCnt.SQL = "Select * from xxCode "
        mCnt.SQL = mCnt.SQL & " Where upper(codetype) = 'TKTYPE' "
        mCnt.SQL = mCnt.SQL & " and Dscp = " & QuotStr(vItemName, False)
        tmpRS = mCnt.Execute("", 0)
        If Not tmpRS.EOF Then
            vTKType = tmpRS("Code") & ""
        End If

        vSQL = "select * from tk_i"
        vSQL = vSQL & " where tkno = " & QuotStr(psTKNo, False)
        vSQL = vSQL & " and tktype = " & QuotStr(vTKType, False)
        tmpRS = mCnt.ExecuteSet(vSQL)
        If Not tmpRS.EOF Then
            vCsno = tmpRS("Csno") & ""
            vBatchNo = tmpRS("TKBatch") & ""
            vTKAMT = ValFS(tmpRS("TKPrice") & "")
            vTKDateU = tmpRS("TKDateU") & ""
            vTKDateS = tmpRS("TKDateS") & ""
            vUstoreID = tmpRS("UstoreID") & ""
        Else
            GoTo L0
        End If

        ' A ticket with a redeeming store recorded is left alone, because only unused tickets may
        ' have their sale removed.
        If vUstoreID <> "" Then
            GoTo L0
        End If

        vSQL = "delete from tk_i "
        vSQL = vSQL & " where csno = " & QuotStr(vCsno, False)
        vSQL = vSQL & "  and tkbatch =  " & QuotStr(vBatchNo, False)
        vSQL = vSQL & "  and tkno = " & QuotStr(psTKNo, False)
        mCnt.Execute(vSQL, 0)
        '發現操作銀行票券-銷售票券,取消後 ,tk_i再重新新增時有資料重複的現象 20070416 updated
        vSQL = " update tk_h set tkcount = tkcount - 1 "
        vSQL = vSQL & " , tkamt = tkamt - " & vTKAMT
        vSQL = vSQL & " , upddate = " & mCnt.GetDateString
        vSQL = vSQL & " where csno = " & QuotStr(vCsno, False)
        vSQL = vSQL & " and tkbatch =  " & QuotStr(vBatchNo, False)
        vSQL = vSQL & " and tktype = " & QuotStr(vTKType, False)
        vSQL = vSQL & " and tkdscp = " & QuotStr(vItemName, False)
        mCnt.Execute(vSQL, 0)

        vLog = "刪除銷售票號:" & psTKNo & " 批次號:" & vBatchNo & "/" & vCsno
        WriteLog(gPOSID & "_" & vLog)

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("cancel_SaleTK")
        Resume L0
    End Sub
    '票券銷售Request檢核
    Private Function Check_SaleTK(ByVal psItemName As String, ByVal psTKNo As String, ByVal psQty As Decimal) As Boolean
    On Error GoTo L1
        Dim vLog As String
        Dim tmpRS As FitsRS
        Dim vTKType As String
        Dim vCsno As String
        Dim vTKDateS As String
        Dim vTKDateU As String
        Dim vTKAMT As Decimal '售價
        Dim vUstoreID As String
        Dim vBatchNo As String
        Dim vItemName As String
        vItemName = psItemName

        Check_SaleTK = False
        vCsno = ""
        vTKDateS = ""
        vTKDateU = ""
        vTKAMT = 0
        vUstoreID = ""
        vBatchNo = ""

        ' An empty number or non-positive quantity is written to the log, and checking continues
        ' to the lookups.
        If psTKNo = "" Then
            vLog = "品名:" & vItemName & "/無票券號碼!"
            WriteLog(vLog)
        End If

        If psQty <= 0 Then
            vLog = "品名:" & vItemName & "/數量小於零!"
            WriteLog(vLog)
        End If

        mCnt.SQL = "Select * from xxCode "
        mCnt.SQL = mCnt.SQL & " Where upper(codetype) = 'TKTYPE' "
        mCnt.SQL = mCnt.SQL & " and Dscp = " & QuotStr(vItemName, False)
        tmpRS = mCnt.Execute("", 0)
        If Not tmpRS.EOF Then
            vTKType = tmpRS("Code") & ""
        Else
            vLog = "票券編號:" & psTKNo & "/品名:" & psItemName & "/找不到票券代碼!"
            WriteLog(vLog)
            GoTo L0
        End If

        vSQL = "select * from tk_i"
        vSQL = vSQL & " where tkno = " & QuotStr(psTKNo, False)
        vSQL = vSQL & " and tktype = " & QuotStr(vTKType, False)
        tmpRS = mCnt.ExecuteSet(vSQL)
        If Not tmpRS.EOF Then
            vCsno = tmpRS("Csno") & ""
            vBatchNo = tmpRS("TKBatch") & ""
            vTKAMT = ValFS(tmpRS("TKPrice") & "")
            vTKDateU = tmpRS("TKDateU") & ""
            vTKDateS = tmpRS("TKDateS") & ""
            vUstoreID = tmpRS("UstoreID") & ""
        Else
            vLog = "票券編號:" & psTKNo & "/找不到票券資料,無法取消!"
            WriteLog(vLog)
            GoTo L0
        End If

        ' Either a redeeming store or a use date blocks cancelling the sale.
        If vUstoreID <> "" Then

            vLog = "票券編號:" & psTKNo & "/票券已被使用,無法取消!"
            WriteLog(vLog)
        ElseIf vTKDateU <> "" Then
            vLog = "票券編號:" & psTKNo & "/票券已被使用,無法取消!"

            WriteLog(vLog)
        Else
            Check_SaleTK = True

        End If
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("Check_SaleTK")
        Resume Next
    End Function

    '票券取消檢核
    Private Function Check_UseTK(ByVal psItemName As String, ByVal psTKNo As String, ByVal pdQty As Decimal) As Boolean
    On Error GoTo L1
        Dim tmpRS As FitsRS
        Dim vLog As String
        Dim vTKType As String
        Dim vItemName As String = psItemName
        Dim vCsno As String
        Dim vTKDateS As String
        Dim vTKDateU As String
        Dim vOldStoreID As String
        Dim vBatchNo As String
        Dim vTKAMT As Decimal '售價
        Dim vUstoreID As String
        vItemName = Mid(vItemName, 1, Len(vItemName) - 2) '要把店名拿掉
        vCsno = ""
        vTKDateS = ""
        vTKDateU = ""
        vTKAMT = 0
        vOldStoreID = ""
        vBatchNo = ""
        vUstoreID = ""
        Check_UseTK = False
        If psTKNo = "" Then
            vLog = "品名:" & psItemName & "/無票券號碼!"
            WriteLog(vLog)
        End If
        If pdQty <= 0 Then
            vLog = "票券號碼:" & psTKNo & "/數量小於零!"
            WriteLog(vLog)
        End If

        mCnt.SQL = "Select * from xxCode "
        mCnt.SQL = mCnt.SQL & " Where upper(codetype) = 'TKTYPE' "
        mCnt.SQL = mCnt.SQL & " and Dscp = " & QuotStr(vItemName, False)
        tmpRS = mCnt.Execute("", 0)
        If Not tmpRS.EOF Then
            vTKType = tmpRS("Code") & ""
        Else
            vLog = "票券編號:" & psTKNo & "/品名:" & psItemName & "/找不到票券代碼!"
            WriteLog(vLog)
            GoTo L0
        End If

        vSQL = "select * from tk_i"
        vSQL = vSQL & " where tkno = " & QuotStr(psTKNo, False)
        vSQL = vSQL & " and tktype = " & QuotStr(vTKType, False)
        tmpRS = mCnt.ExecuteSet(vSQL)
        If Not tmpRS.EOF Then
            vCsno = tmpRS("Csno") & ""
            vBatchNo = tmpRS("TKBatch") & ""
            vTKAMT = ValFS(tmpRS("TKPrice") & "")
            vTKDateU = tmpRS("TKDateU") & ""
            vTKDateS = tmpRS("TKDateS") & ""
            vUstoreID = tmpRS("UstoreID") & ""
        Else
            vLog = "票券號碼:" & psTKNo & "/找不到票券資料!"
            WriteLog(vLog)
        End If

        ' An unused ticket or a missing tk_i row is logged but still passes, because cancel_UseTK
        ' skips those cases itself.
        If vUstoreID = "" Then
            vLog = "票券號碼:" & psTKNo & "/票券未使用!"
            WriteLog(vLog)
        End If

        Check_UseTK = True
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("Check_UseTK")
        Resume Next
    End Function

    '票券銷售/使用Request檢核
    Private Function CheckTK(ByVal psCheckNo As String) As Boolean
    On Error GoTo L2
        Dim RS As FitsRS
        Dim RS1 As FitsRS
        Dim vCtrlFlag As String = ""
        Dim psItemName As String
        Dim psTKNo As String
        Dim pdQty As Decimal
        Dim psRcdID As Decimal
        Dim vTypeNo As String
        Dim vRemark As String
        Dim vRemarks As String()
        Dim vSQL As String
        CheckTK = False

        vSQL = "select * from orderi"
        vSQL = vSQL & " where refcheckno = " & QuotStr(psCheckNo, False)
        RS = FitsDB.goFC.ExecuteSet(vSQL)
        While Not RS.EOF
            psRcdID = ValFS(RS("rno") & "")
            pdQty = ValFS(RS("Qty") & "")
            psItemName = RS("ItemName") & ""
            vTypeNo = RS("TypeNo") & ""
            vRemark = RS("Remark") & ""
            vSQL = "select CtrlFlag from menuitem"
            vSQL = vSQL & " where typeno = " & QuotStr(vTypeNo, False)
            vSQL = vSQL & " and itemname = " & QuotStr(psItemName, False)
            RS1 = FitsDB.goFC.ExecuteSet(vSQL)
            If Not RS1.EOF Then
                vCtrlFlag = RS1("CtrlFlag") & ""
            Else
                vCtrlFlag = ""
            End If
            Select Case vCtrlFlag
                Case "TS" '販賣票券
                    vRemarks = Split(vRemark, "~")
                    psTKNo = vRemarks(0)
                    ' The first failing line jumps to L1 with the result still False, so VoidTK
                    ' cancels nothing on the check.
                    If Check_SaleTK(psItemName, psTKNo, pdQty) = False Then GoTo L1
                Case "TU" '使用票券
                    vRemarks = Split(vRemark, "~")
                    psTKNo = vRemarks(0)
                    If Check_UseTK(psItemName, psTKNo, pdQty) = False Then GoTo L1
            End Select
            RS.MoveNext()
        End While

        CheckTK = True
L1:
        On Error Resume Next
        Exit Function
L2:
        ErrorProc("CheckTK")
        Resume Next
    End Function
End Module
