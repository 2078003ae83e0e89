Option Strict Off
Option Explicit On

Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rewrites the DD transaction file of a past business date (DAT\DD yyyyMMdd _ store .TXT)
    ''' with DailyTXNbackup, the writer the day close uses, and copies it to the BakPath folder
    ''' as the day close and 修改營業日 do.
    ''' </summary>
    Sub genDDFile(ByVal psOPDate As String)
        On Error GoTo ErrHand
        Dim lsName As String, lsDD As String, lsMsg As String
        Dim lsBakPath As String = ""

        lsName = "DD" & FormatFS(CVDate(psOPDate), "yyyyMMdd") & "_" & gStoreID & ".TXT"
        lsDD = App.Path & "\..\DAT\" & lsName
        If DailyTXNbackup(psOPDate, lsDD) = False Then
            lsMsg = _T("產生日交易資料檔失敗: ", "") & lsDD
        Else
            If GetParamValue("BakPath", lsBakPath, Nothing) = False Then lsBakPath = "C:\BK35_SD"
            If DirExists(lsBakPath) Then FileCopy(lsDD, lsBakPath & "\" & lsName)
            lsMsg = _T("產生日交易資料檔: ", "") & lsDD
        End If
        DisplblMsg(lblMsg, lsMsg, 0)
        WriteAPLog(App.EXEName, _T("重作DD檔", ""), lsMsg, Nothing)

EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("fmAP220_genDDFile")
        Resume EndFunc
    End Sub

End Class
