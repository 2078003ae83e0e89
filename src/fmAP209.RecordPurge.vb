' Deletes business records older than a configured number of days from a fixed list of tables, and
' handles a few form events. ClearOrderDOM turns the ClearOrderDOM parameter into a cutoff date
' before the given operating date, then runs one DELETE per table in a fixed order, showing each
' count on lblMsg. Any runtime error jumps to the shared error label and stops the remaining
' steps. The checkbox handlers hand the changed control to bmBK3. Clicking the title runs an FTP
' round-trip test with message boxes after each step.
Option Strict Off
Option Explicit On

Imports ADODB
Imports C1.Win.C1FlexGrid

Partial Public Class fmAP209
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' pvOPDate is the operating date the cutoff is counted back from; for example, with a keep
    ''' value of 30, the cutoff is 30 days before pvOPDate.
    ''' </summary>
    Private Sub ClearOrderDOM(ByVal pvOPDate As Object)
        ' After any error, the remaining deletes and the completion log are skipped. Nothing in
        ' this method undoes statements that have already executed.
        On Error GoTo Err_Renamed
        Dim vClearOrderDOM As String
        Dim vKeepDays As Integer
        Dim vSQL As String
        Dim vMsg As String
        Dim vClearDate, vClearDateStr As Object

        vClearOrderDOM = ""
        ' A failed parameter read is treated the same as an unset parameter.
        If goFC.GetParamValue("ClearOrderDOM", vClearOrderDOM) = False Then vClearOrderDOM = ""

        If gsServerID = "" Then    ' 單機版尚無ServerID,需設定預設值
            ' The 185-day default applies only when there is no ServerID. With a ServerID, an
            ' unset parameter ends the purge at the next check with nothing deleted.
            If vClearOrderDOM = "" Then
                vClearOrderDOM = "185"
                vMsg = _T("單機版預設自動清檔設定:", "") & vClearOrderDOM
                WriteAPLog(App.EXEName, "清檔作業", vMsg, Nothing)
            End If
        End If

        If vClearOrderDOM = "" Then Exit Sub
        ' Only the exact string "0" gives zero keep days, which puts the cutoff on pvOPDate
        ' itself. Any other value that ValFS turns into less than 1 ends the purge without
        ' deleting anything.
        If vClearOrderDOM = "0" Then
            vKeepDays = 0
        Else
            vKeepDays = ValFS(vClearOrderDOM)
            If vKeepDays < 1 Then Exit Sub        ' 保留天數
        End If

        ' If pvOPDate cannot be converted by CVDate, the error handler runs before any table is
        ' touched.
        vClearDate = DateAdd("d", vKeepDays * -1, CVDate(pvOPDate))      ' 點單資料保留天數 & 清檔日期
        ' The cutoff is formatted once with gCalendar, and every statement passes that same string
        ' through QuotDate.
        vClearDateStr = FormatFS(vClearDate, gCalendar)
        vMsg = _T("ClearOrderDOM:", "") & vClearDateStr
        WriteLog(vMsg)

        vSQL = "Delete FROM ORDERH"
        ' The comparison is strict, so rows dated on the cutoff day are kept. Every table below
        ' uses this same vClearDateStr.
        vSQL = vSQL & " WHERE OPDate < " & goFC.QuotDate(vClearDateStr)
        ' vRecAffected is not declared in this method. Each Execute call overwrites it with that
        ' statement's count, and the count is read right away for the message.
        goFC.Execute(vSQL, vRecAffected)            ' 刪除點單記錄檔
        vMsg = _T("點單記錄檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        vSQL = "Delete FROM ORDERI"
        vSQL = vSQL & " WHERE OPDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除點單明細檔
        vMsg = _T("點單明細檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        vSQL = "Delete FROM OCHECK"
        vSQL = vSQL & " WHERE OPDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除帳單檔
        vMsg = _T("帳單檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        ' INVOICE and InvE are purged without showing a count on lblMsg.
        vSQL = "Delete FROM INVOICE  "
        vSQL = vSQL & " WHERE OPDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除營業記錄檔
        Pause(0.1)

        ' InvE is deleted only if it exists. Every other table is deleted unconditionally, so a
        ' missing table raises an error and stops the purge at that point.
        If goFC.TableExists("InvE") = True Then
            vSQL = "DELETE FROM INVE "
            vSQL = vSQL & " WHERE OPDate < " & goFC.QuotDate(vClearDateStr)
            goFC.Execute(vSQL, vRecAffected)            ' 刪除發票記錄檔
            Pause(0.1)
        End If

        vSQL = "Delete FROM M_CHECK"
        vSQL = vSQL & " WHERE OPDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除月結檔
        vMsg = _T("月結檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        vSQL = "Delete FROM M_SLIP"
        ' Each table is filtered on its own date column (SlipDate, SCDate, OrderDate, ProdDate,
        ' ShipDate, FileDate), but all use the same cutoff.
        vSQL = vSQL & " WHERE SlipDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除收支檔
        vMsg = _T("收支檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        vSQL = "Delete FROM MATRPT "
        vSQL = vSQL & " WHERE SCDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除 MATRPT 檔
        vMsg = _T("MATRPT檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        vSQL = "Delete FROM MATORDER "
        vSQL = vSQL & " WHERE OrderDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除 MATORDER 檔
        vMsg = _T("MATIO檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        vSQL = "Delete FROM MATIO "
        vSQL = vSQL & " WHERE OPDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除 MATIO 檔
        vMsg = _T("MATIO檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        vSQL = "Delete FROM PRODRPT "
        vSQL = vSQL & " WHERE ProdDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除 PRODRPT 檔
        vMsg = _T("PRODRPT檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        vSQL = "Delete FROM PRODH "
        vSQL = vSQL & " WHERE OPDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除 PRODH 檔
        vMsg = _T("PRODH檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        vSQL = "Delete FROM PRODI "
        vSQL = vSQL & " WHERE OPDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除 PRODI 檔
        vMsg = _T("PRODI檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        vSQL = "Delete FROM PO_H "
        vSQL = vSQL & " WHERE ShipDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除 PO_H 檔
        vMsg = _T("PO_H檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        vSQL = "Delete FROM PO_I "
        vSQL = vSQL & " WHERE ShipDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除 PO_I 檔
        vMsg = _T("PO_I檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        ' The operation log is purged with the same cutoff. The completion entry written below
        ' comes after this delete, so it is kept.
        vSQL = "DELETE FROM xxAPLog"
        vSQL = vSQL & " WHERE FileDate < " & goFC.QuotDate(vClearDateStr)
        goFC.Execute(vSQL, vRecAffected)            ' 刪除作業記錄檔
        vMsg = _T("作業記錄檔清除資料筆數:", "") & vRecAffected
        DisplblMsg(lblMsg, vMsg, 0)
        Pause(0.1)

        ' This step is reached only when every statement before it has succeeded.
        vMsg = _T("作業完成, 清除資料日期:", "") & vClearDateStr
        WriteAPLog(App.EXEName, "清檔作業", vMsg, Nothing)
        WriteLog(vMsg)

Exit_Renamed:
        On Error Resume Next
        Exit Sub

Err_Renamed:
        ' The error is reported under this routine's name, and then control leaves through the
        ' exit label.
        ErrorProc("fmAP209_ClearOrderDOM")
        Resume Exit_Renamed
        Resume Next
    End Sub

    ''' <summary>
    ''' Two of these handlers call bmBK3.SetChkParam with only the sender. The others call
    ''' SetChkSetting, which also receives App.EXEName.
    ''' </summary>
    Private Sub chkDailyTimeRpt_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        bmBK3.SetChkParam(sender)
    End Sub

    Private Sub chkDailyClearAll_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        bmBK3.SetChkParam(sender)
    End Sub

    Private Sub chkResetKPType_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        bmBK3.SetChkSetting(sender, App.EXEName)
    End Sub

    Private Sub chkAutoShift_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        bmBK3.SetChkSetting(sender, App.EXEName)
    End Sub

    ''' <summary>
    ''' Clicking the title runs an FTP test, but not when CheckIDE reports that the program is
    ''' running in the IDE.
    ''' </summary>
    Private Sub lblTitle_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTitle.Click
        On Error GoTo Err_Renamed
        Dim vMsg, vMsg2 As String
        Dim vFs As FitsFTP

        vMsg = ""
        vMsg2 = ""

        If bmBase.CheckIDE = True Then Exit Sub

        ' The test connects to the FTP host, account and password of the settings (registry
        ' BKSENDBHQ\FTP), in passive mode.
        vFs = New FitsFTP(GetSetting("BKSENDBHQ", "FTP", "FtpHostIP", ""), GetSetting("BKSENDBHQ", "FTP", "FtpUserName", ""), _
                          GetSetting("BKSENDBHQ", "FTP", "FtpPassword", ""), "Y", "")
        ' A failed Open only shows a message. The directory, download and upload steps still run
        ' afterwards.
        If vFs.Open() = False Then
            vMsg = "Open error"
            frmMsg.ShowMsg(vMsg, "", False)
        End If
        vMsg = "上傳設定:" & vFs.SendDir
        vMsg = vMsg & "下載: " & vFs.GetDir
        frmMsg.ShowMsg(vMsg, "", False)

        If vFs.ChDir("APK") = False Then
            vMsg = "CD to APK fail"
            frmMsg.ShowMsg(vMsg, "", False)
        Else
            vMsg = "CD to APK"
            frmMsg.ShowMsg(vMsg, "", False)
        End If
        ' Files matching akd* in the APK directory are fetched into D:\test, and success or
        ' failure is reported in a message.
        If vFs.GetFile("D:\test", "akd*", Nothing, "") = False Then
            vMsg = "get fail"
            frmMsg.ShowMsg(vMsg, "", False)
        Else
            vMsg = "get OK"
            frmMsg.ShowMsg(vMsg, "", False)
        End If

        ' The local file is uploaded under the remote name test.apk. On failure, PutFile's own
        ' text in vMsg is shown.
        If vFs.PutFile("D:\test\AKD_R01.apk", "test.apk", vMsg) = False Then
            frmMsg.ShowMsg(vMsg, "", False)
        Else
            vMsg = "put test.exe OK"
            frmMsg.ShowMsg(vMsg, "", False)
        End If

        ' Close is reached only on the normal path. An error jumps past it to the handler.
        vFs.Close()


Exit_Renamed:
        On Error Resume Next
        Exit Sub

Err_Renamed:
        ErrorProc("lblTitle_Click")
        Resume Exit_Renamed
        Resume Next
    End Sub

    Private Sub chkShiftRpt_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        bmBK3.SetChkSetting(sender, App.EXEName)
    End Sub

    Private Sub chkTM88form_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkTM88form.CheckedChanged
        bmBK3.SetChkSetting(sender, App.EXEName)
    End Sub

End Class
