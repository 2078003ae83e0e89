Imports System.IO
Imports C1.Win.C1FlexGrid
Imports VB = Microsoft.VisualBasic

Partial Public Class fmAP209
    Inherits System.Windows.Forms.Form

    Function LoadStoreMenu(ByVal pvFileName As String) As Boolean
        Dim vLineCnt
        Dim rs As StreamReader
        Dim myrecord, a
        Dim vCells
        Dim vFileDate
        Dim vTableName, vFieldList
        Dim vValueList
        Dim LoadCNT
        Dim IsOK
        Dim IsHeadOK

        On Error GoTo ErrorHandler

        LoadStoreMenu = False
        If bmBase.FileExists(pvFileName) = False Then GoTo ExitHere

        IsOK = False
        rs = New StreamReader(pvFileName, System.Text.Encoding.Default)
        vLineCnt = 0
        While rs.EndOfStream = False
            myrecord = rs.ReadLine
            vLineCnt = vLineCnt + 1
            If bmBase.LeftFS(myrecord, 8) = "FILEDATE" Then
                vFileDate = Mid(myrecord, 10)
            Else
                If bmBase.LeftFS(myrecord, 8) = "TABLECSV" Then
                    vTableName = Mid(myrecord, 10)
                    LoadCNT = 0
                    IsHeadOK = False
                    vSQL = "Delete from " & vTableName
                    goFC.Execute(vSQL)
                    '讀值
                    myrecord = rs.ReadLine
                    vLineCnt = vLineCnt + 1
                    If Len(myrecord) < 1 Then Exit While
                    vCells = Split(myrecord, ",")
                    For a = 0 To UBound(vCells)
                        If a = 0 Then
                            vFieldList = vCells(0)
                        Else
                            vFieldList = vFieldList & "," & vCells(a)
                        End If
                    Next
                    Continue While
                End If
                vCells = Split(myrecord, ",")
                For a = 0 To UBound(vCells)
                    If Len(vCells(a)) < 1 Then vCells(a) = "NULL"
                    If bmBase.LeftFS(vCells(a), 1) = "#" Then
                        vCells(a) = Replace(vCells(a), "#", "'")
                    End If
                    If a = 0 Then
                        vValueList = vCells(a)
                    Else
                        vValueList = vValueList & "," & vCells(a)
                    End If
                Next
                LoadCNT = LoadCNT + 1
                vSQL = "INSERT INTO " & vTableName
                vSQL = vSQL & " ( " & vFieldList & " ) "
                vSQL = vSQL & " Values ( " & vValueList & " ) "
                goFC.Execute(vSQL)
            End If
        End While

        WriteAPLog(App.EXEName, "StoreMenu", _T("載入分店共用資料檔OK"), Nothing)

        IsOK = True

        LoadStoreMenu = True

ExitHere:
        On Error Resume Next
        rs.Close()
        Exit Function

ErrorHandler:
        Call ErrorProc("fmAP209_LoadStoreMenu")
        Resume ExitHere

    End Function

    Private Sub genProdOrder(ByVal pvOPDate, ByVal pvBakPath)
        On Error GoTo ErrorHandler
        Dim rsPO As FitsRS
        Dim vFile, vOrderNo, vStatus, vUpdDate
        Dim f As String

        vSQL = "Select OrderNo, Status  , amt, UpdDate from PO_H "

        vSQL = vSQL & " Where (ShipDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "    or OrderDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ) And OrderType <> '1' "
        vSQL = vSQL & " Order by orderno "
        rsPO = goFC.Execute(vSQL)
        If rsPO.EOF Then GoTo ExitHere
        f = _T("處理PO備份") & ":genProdOrder"
        WriteLog(f)
        While rsPO.EOF = False
            vOrderNo = rsPO.Field("OrderNo") & ""
            vStatus = rsPO.Field("Status") & ""
            vUpdDate = rsPO.Field("UpdDate") & ""
            If vStatus = "" Then
                f = _T("無異動") & ":" & vOrderNo
                WriteLog(f)
            ElseIf vUpdDate = "" Then
                f = _T("無更新") & ":" & vOrderNo
                WriteLog(f)
            ElseIf GenPOFile(App.Path & "\..\DAT", vOrderNo) = False Then
                '逐筆處理，PO_H ->PO file
                f = _T("GenPOFile失敗") & ":" & vOrderNo
                WriteAPLog(App.EXEName, _T("日結備份PO檔"), f, Nothing)
            Else
                vFile = "PO" & vOrderNo & "_" & gStoreID & ".txt"
                'Copy to doBakPath + \PO\
                On Error Resume Next
                If DirExists(pvBakPath & "\PO") = False Then MkDir(pvBakPath & "\PO")
                If FileExists(pvBakPath & "\PO\" & vFile) Then Kill(pvBakPath & "\PO\" & vFile)
                FileCopy(App.Path & "\..\DAT\" & vFile, pvBakPath & "\PO\" & vFile)
                On Error GoTo ErrorHandler
            End If
            rsPO.MoveNext()
        End While

ExitHere:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        Call ErrorProc("fmAP209_genProdOrder")
        Resume Next
    End Sub
    Private Sub genProdOrder_STL(ByVal pvOPDate, ByVal pvBakPath)
        On Error GoTo ErrorHandler
        Dim rsPO As FitsRS
        Dim vFile, vOrderNo, vStatus, vUpdDate
        Dim f As String

        vSQL = "Select OrderNo, Status  , amt, UpdDate from PO_H "

        vSQL = vSQL & " Where (FileDate >= " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "    or UpdDate >= " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ) And OrderType <> '1' "
        vSQL = vSQL & " Order by orderno "
        rsPO = goFC.Execute(vSQL)
        If rsPO.EOF Then GoTo ExitHere
        f = _T("處理PO檔") & ":genProdOrder_STL"
        WriteLog(f)
        While rsPO.EOF = False
            vOrderNo = rsPO.Field("OrderNo") & ""
            vStatus = rsPO.Field("Status") & ""
            vUpdDate = rsPO.Field("UpdDate") & ""
            '逐筆處理，PO_H ->PO file
            If GenPOFile(App.Path & "\..\DAT", vOrderNo) = False Then
                f = _T("GenPOFile失敗") & ":" & vOrderNo
                WriteAPLog(App.EXEName, _T("日結備份PO檔"), f, Nothing)
                WriteLog(f)
            Else
                vFile = "PO" & vOrderNo & "_" & gStoreID & ".txt"
                'Copy to doBakPath + "\PO\"
                On Error Resume Next
                If DirExists(pvBakPath & "\PO") = False Then MkDir(pvBakPath & "\PO")
                If FileExists(pvBakPath & "\PO\" & vFile) Then Kill(pvBakPath & "\PO\" & vFile)
                FileCopy(App.Path & "\..\DAT\" & vFile, pvBakPath & "\PO\" & vFile)
                On Error GoTo ErrorHandler
            End If
            rsPO.MoveNext()
        End While

ExitHere:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        Call ErrorProc("fmAP209_genProdOrder_STL")
        Resume Next
    End Sub

    Private Sub SendPOProc(ByVal pvFileName As String)
        Dim myFtp As FitsFTP
        Dim pvFullFileName, pvFullFileName_Back As String
        Dim vRegApp As String
        Dim FtpLocalDir As String
        Dim FtpLogDir
        Dim FtpRemoteDir As String
        Dim msg As String = ""
        Dim FtpIP As String
        Dim FtpUser As String
        Dim FtpPwd As String
        Dim chkPassiveMode As String
        Dim vCompFileName As String
        Dim vSent As Boolean = False

        On Error GoTo ErrorHandler

        '取出訂貨設定資料[帳號,設定檔,訂單檔]
        vRegApp = "BKSENDBHQ"

        '取出FTP伺服器
        FtpIP = GetSetting(vRegApp, "FTP", "FtpHostIP", "")
        FtpUser = GetSetting(vRegApp, "FTP", "FtpUserName", "")
        FtpPwd = GetSetting(vRegApp, "FTP", "FtpPassword", "")
        FtpRemoteDir = GetSetting(vRegApp, "FTP", "SendDir", "")
        chkPassiveMode = GetSetting("BK3", "BKSendBHQ", "chkPassiveMode")

        If FtpIP = "" Then
            msg = _T("沒有設定訂單上傳主機")
            frmMsg.ShowMsg(msg)
            GoTo ExitHere
        End If

        If FtpUser = "" Then
            msg = _T("沒有設定訂單上傳帳號")
            frmMsg.ShowMsg(msg)
            GoTo ExitHere
        End If


        myFtp = New FitsFTP(FtpIP, FtpUser, FtpPwd)
        myFtp.Open()

        '進入待傳檔案目錄
        If FtpRemoteDir <> "" Then myFtp.ChDir(FtpRemoteDir)

        FtpLocalDir = App.Path & "\..\DAT"
        FtpLogDir = App.Path & "\..\LOG"
        If DirExists(FtpLogDir) = False Then
            msg = _T("LOG資料夾錯務:") & FtpLogDir
            frmMsg.ShowMsg(msg)
        End If
        '找出要處理傳輸的檔案
        vCompFileName = pvFileName

        pvFullFileName = AddBackslash(FtpLocalDir, "\") & vCompFileName
        pvFullFileName_Back = AddBackslash(FtpLogDir, "\") & vCompFileName

        If myFtp.PutFile(pvFullFileName, vCompFileName, msg) = False Then
            msg = "上傳失敗:" & msg
        Else
            msg = "上傳成功"
            vSent = True
        End If

        msg = vCompFileName & ":" & msg
        WriteLog(msg)

        If vSent AndAlso FileExists(pvFullFileName_Back) Then
            File.Delete(pvFullFileName_Back)
        End If
        If vSent AndAlso FileExists(pvFullFileName) Then
            File.Move(pvFullFileName, pvFullFileName_Back)
        End If

        myFtp.Close()

ExitHere:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        Call ErrorProc("fmAP209_SendPOProc")
        Resume Next

    End Sub


End Class
