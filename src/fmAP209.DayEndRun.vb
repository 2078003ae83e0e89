' Runs the point-of-sale day-end close when the execute button is clicked. It first checks that a
' business date is set and that open orders and shift handovers allow closing. It then optionally
' advances the stored business date, voids open test-table orders, stamps the day's open records
' with the closed date and writes the day-close record. Next it builds backup and export files,
' loads any category, promotion and price files dated for the new day, prints the daily report
' and, when configured, uploads files by FTP or through APSendHQ.exe. The steps share state
' through globals such as gOPDate, goFC and gStoreID, through registry settings and through the
' rule that rows with a null OPDate belong to the open day. Every early stop or error goes to
' EndProc, which re-enables the form, while a full run ends with End and closes the application.
Option Strict Off
Option Explicit On
Partial Public Class fmAP209
    Inherits System.Windows.Forms.Form

    Private Sub cmdExec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExec.Click
        ' Any runtime error not covered by a local Resume Next block jumps to ErrProc, which logs
        ' it and then restores the form through EndProc. Each Resume Next section below switches
        ' back to ErrProc before the next real step.
        On Error GoTo ErrProc
        Dim rs As FitsRS
        Dim cSQL As String, vSendLL As String, vBakPath As String
        Dim bError As Boolean, bSave As Boolean
        Dim xParam As xxParam
        Dim NewOPDate As Object
        Dim vCashCount As Object
        Dim iRow As Object
        Dim vTblSeq As Object
        Dim sTmp As String, nTC As Integer
        Dim vMsg As String = ""
        Dim vOver As String = ""
        Dim sDailyNoClear As String, sDeptStore As String, sDailyCheckShift As String
        Dim sDailyAutoShift As String, sDailyResetKPType As String, sDoNotGenDDFile As String
        Dim sBKsendBHQ As String, sBK3sendHQ As String, sEDCType As String
        Dim sMenuBackup As String
        Dim vNo As String
        Dim vOPDate As Object
        Dim bChangeOPDate As Object
        Dim vFileDate As Object
        Dim vDDFile As Object
        Dim vSendName As Object
        Dim vLastDate As Object
        Dim vTotalR As Integer
        Dim vBakFile As String, vDelDateStr As String
        Dim vDelDate As Date
        Dim vSendPL As String
        Dim vOPDate2 As Date
        Dim vQryDate As Object
        Dim vID As Object
        Dim sSendFile As String
        Dim vTCFile As Object, vFTLog As Object
        Dim vImportFile As Object, vNewData As Object
        Dim In_Count As Integer, In_Err As Integer
        Dim vv As Integer
        Dim vAreaNo As Object, vTblNo As Object, vTblName As Object, vOrderPID As Object
        Dim OPDate As Object, cKey As Object, vNewOrderPID As Object
        Dim vFTP As FitsFTP
        Dim vFTPRet As String
        Dim vDatFile As String, vLogFile As String, vLogDir As String

        ' Disabling the whole form stops a second click from starting another close while this one
        ' runs. Every exit through EndProc enables it again.
        Enabled = False
        sDailyNoClear = ""
        DoEvents()
        ' Both steps are tied to the invoice flag gvInvE. The void-invoice check runs only for one
        ' customer-app code, and InvPost.exe is started with the "DU" argument before any close
        ' checks are made.
        If gvInvE = "Y" And gvCustApp = "DORRALIO" Then
            CheckVoidInv()
            DoEvents()
        End If
        If gvInvE = "Y" Then
            StartProg("InvPost.exe", "DU", 0)
        End If
        ' Parameter pattern used throughout: if GetParamValue returns False, the option falls back
        ' to a default, usually "N". If it returns True, the value is upper-cased, so "y" and "Y"
        ' both switch the option on.
        If (Not goFC.GetParamValue("DailyNoClear", sDailyNoClear)) Then
            sDailyNoClear = "N"
        Else
            sDailyNoClear = UCase(sDailyNoClear)
        End If
        vOPDate = gOPDate
        ' An empty business date stops the run before anything is written. The single-case Select
        ' works like an If.
        Select Case vOPDate
            Case ""
                vMsg = _T("營業日期未設定", "")
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo EndProc
        End Select
        ' For this customer-app code, the close is refused on every POS except the one with ID
        ' "001".
        If gvCustApp = "STL" Then
            If gPOSID <> "001" Then
                vMsg = "必需在主機(001)進行日結!"
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo EndProc
            End If
        End If
        sDeptStore = ""
        If (Not goFC.GetParamValue("DeptStore", sDeptStore)) Then
            sDeptStore = ""
        End If
        ' If both the check count and the open-order count read "0", there is nothing to close and
        ' the run stops. The exception is when DeptStore is "Y", which lets the close go on with
        ' no transactions.
        If txtOCheckCount.Text = "0" And txtOrderHCount.Text = "0" Then
            If UCase(sDeptStore) <> "Y" Then
                vMsg = _T("沒有交易資料, 無法進行日結!", "") & vbCrLf & _T("要補印日報表, 請用主選單中的[補印日報表]作業.", "")
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo EndProc
            End If
        End If
        ' Open orders only raise a confirmation, and only when DailyNoClear is not "Y". In that
        ' other mode, open orders stay open on purpose and are renumbered for the new day further
        ' down. Going on with open orders is also written to the application log.
        If sDailyNoClear <> "Y" And ValFS(txtOrderHCount.Text) > 0 Then
            vMsg = _T("還有", "") & txtOrderHCount.Text & _T("張點單未結帳!", "") & vbCrLf & _T("要繼續作業嗎?", "")
            If Not (frmSure.ShowMsg(vMsg, "", True)) Then
                GoTo EndProc
            End If
            vMsg = _T("還有", "") & txtOrderHCount.Text & _T("張點單未結帳", "")
            WriteAPLog(App.EXEName, _T("日結作業檢查", ""), vMsg, Nothing)
        End If

        sDailyCheckShift = ""

        If (Not goFC.GetParamValue("DailyCheckShift", sDailyCheckShift)) Then
            sDailyCheckShift = ""
        Else
            sDailyCheckShift = UCase(sDailyCheckShift)
        End If
        ' With DailyCheckShift on, any open-day check (OPDate null) whose shiftid is empty blocks
        ' the close until a shift handover is done. For example, a count of 2 stops the run with a
        ' message.
        If sDailyCheckShift = "Y" Then
            sTmp = "Select count(*) as CountShift from ocheck "
            sTmp = sTmp & " WHERE OPDate is NULL "
            sTmp = sTmp & "   AND shiftid = '' "
            rs = goFC.Execute(sTmp, 0)
            nTC = 0
            If Not rs.EOF Then
                nTC = ValFS(rs("CountShift") & "")
            End If
            If (nTC > 0) Then
                vMsg = _T("還有", "") & nTC & _T("張帳單沒有作交班!", "")
                vMsg = vMsg & vbCrLf & _T("請先完成交班作業", "")
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo EndProc
            End If
        End If
        vCashCount = ""
        ' When cash counting is required, an empty total stops the run. Otherwise the ten
        ' denomination rows are packed into one string and saved to the registry.
        If msDRPrintCashCount = "Y" Then
            If Trim(txtCashTotal.Text) = "" Then
                vMsg = _T("必需先輸入點鈔金額", "")
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo EndProc
            Else

                vCashCount = ""
                ' A row whose Tag is above 1 is stored as "text#count#amount;", so Tag 100 with
                ' count 3 and amount 300 gives "100#3#300;". A Tag of exactly 1 repeats the count
                ' in the amount slot, so a count of 250 gives "text#250#250;". Rows with a Tag of
                ' 0 or blank are skipped.
                For vv = 0 To 9
                    If ValFS(mlstCmd(vv).Tag) > 0 Then
                        If ValFS(mlstCmd(vv).Tag) > 1 Then
                            vCashCount = vCashCount & mlstCmd(vv).Text & "#"
                            vCashCount = vCashCount & mlstCount(vv).Text & "#"
                            vCashCount = vCashCount & mlstAmt(vv).Text & ";"
                        Else
                            vCashCount = vCashCount & mlstCmd(vv).Text & "#"
                            vCashCount = vCashCount & mlstCount(vv).Text & "#"
                            vCashCount = vCashCount & mlstCount(vv).Text & ";"
                        End If
                    End If

                Next
                ' The total is added as a last entry whose middle field is empty. It is saved
                ' twice under AP7\AP209: as part of the packed string and as a plain number.
                vCashCount = vCashCount & _T("點鈔金額##", "") & txtCashTotal.Text & ";"
                SaveSetting("AP7", "AP209", "CashCount", vCashCount)
                SaveSetting("AP7", "AP209", "CashTotal", ValFS(Format(txtCashTotal.Text, "")))
            End If
        End If
        ' This is the last prompt where the operator can back out. Once it is confirmed, the timer
        ' stops, the button is hidden and database changes begin.
        vMsg = _T("日結後當日資料無法再修改", "") & vbCrLf
        vMsg = vMsg & _T("確定執行嗎?", "")
        If Not (frmSure.ShowMsg(vMsg, "", True)) Then
            GoTo EndProc
        End If
        Timer1.Enabled = False
        cmdExec.Visible = False
        Cursor = System.Windows.Forms.Cursors.WaitCursor


        sBKsendBHQ = ""
        If (Not goFC.GetParamValue("BKsendBHQ", sBKsendBHQ)) Then
            sBKsendBHQ = "N"
        Else
            sBKsendBHQ = UCase(sBKsendBHQ)
        End If
        ' The backup folder defaults to C:\BK35_SD unless the BakPath parameter overrides it.
        vBakPath = "C:\BK35_SD"
        If (Not goFC.GetParamValue("BakPath", vBakPath)) Then
            vBakPath = "C:\BK35_SD"
        End If

        vMsg = vOPDate & _T("日結作業", "")
        WriteAPLog(App.EXEName, _T("日結作業開始", ""), vMsg, Nothing)
        vMsg = gPOSID & ":" & vOPDate & _T("日結作業", "")
        WriteLog(vMsg)
        sMenuBackup = ""

        ' Folder creation errors are ignored here. If the configured folder still does not exist,
        ' vBakPath falls back to the default folder, so later copies have somewhere to go.
        On Error Resume Next
        If DirExists(vBakPath) = False Then
            MkDir(vBakPath)
        End If
        If DirExists(vBakPath) = False Then
            vBakPath = "C:\BK35_SD"
            MkDir(vBakPath)
        End If
        On Error GoTo ErrProc
        ' With BKsendBHQ "Y", the menu backup is written into the DAT folder, because the
        ' second-host upload near the end reads it from there. Otherwise it goes into the backup
        ' folder. In both cases an older file is deleted first so DailyMenuBackup writes a fresh
        ' copy.
        If sBKsendBHQ = "Y" Then
            sMenuBackup = App.Path & "\..\DAT\DDMenu_" & gStoreID & ".TXT"
            If FileExists(sMenuBackup) Then
                On Error Resume Next
                IO.File.Delete(sMenuBackup)
                On Error GoTo ErrProc
            End If
            If DailyMenuBackup(gStoreID, sMenuBackup) = False Then
                vMsg = "產生Menu回傳檔錯誤:" & sMenuBackup
                WriteLog(vMsg)
            Else
                vMsg = "產生Menu回傳檔OK:" & sMenuBackup
                WriteLog(vMsg)
            End If
            vMsg = "Menu回傳檔:" & sMenuBackup
            WriteAPLog(App.EXEName, _T("日結作業", ""), vMsg, Nothing)
            DisplblMsg(lblMsg, vMsg, 0)
        ElseIf DirExists(vBakPath) Then
            sMenuBackup = vBakPath & "\DDMenu_" & gStoreID & ".TXT"
            If FileExists(sMenuBackup) Then
                On Error Resume Next
                Kill(sMenuBackup)
                On Error GoTo ErrProc
            End If
            DailyMenuBackup(gStoreID, sMenuBackup)
            vMsg = _T("Menu自動備份:", "") & sMenuBackup
            WriteAPLog(App.EXEName, _T("日結作業", ""), vMsg, Nothing)
        End If

        DoEvents()

        ' NewOPDate is the day after the business date, formatted with gCalendar. It is computed
        ' even when auto-advance is unchecked, because the import file names and the final
        ' messages use it.
        bChangeOPDate = False
        NewOPDate = DateAdd(DateInterval.Day, 1, CVDate(vOPDate))

        NewOPDate = FormatFS(NewOPDate, gCalendar)
        xParam = New xxParam

        ' The OPDate parameter is updated first. If no row was affected, the parameter is inserted
        ' with AddNew. If AddNew returns False, the run stops before any order data has been
        ' touched. On Postgres, upper() is used so the ParamID match ignores case.
        If chkAutoNewOPdate.Checked Then
            '..............更新營業日期
            cSQL = "UPDATE xxPARAM "
            cSQL = cSQL & " SET ParamValue = " & QuotStr(NewOPDate, False)
            cSQL = cSQL & " , Remark = " & QuotStr(gUserID, False)
            cSQL = cSQL & " , UpdDate = " & gGetDate
            If goFC.Dscp = DBType.Postgres Then
                cSQL = cSQL & " WHERE upper(ParamID) = 'OPDATE' "
            Else
                cSQL = cSQL & " WHERE ParamID = 'OPDate' "
            End If
            goFC.Execute(cSQL, vRecAffected)
            If vRecAffected < 1 Then
                xParam.ParamID = "OPDate"
                xParam.ParamName = _T("系統營業日期", "")
                xParam.ParamValue = NewOPDate
                xParam.Remark = gUserID
                bError = xParam.AddNew(goFC)
                If bError = False Then
                    vMsg = _T("寫入系統參數失敗:系統營業日期", "")
                    DisplblMsg(lblMsg, vMsg, 0)
                    GoTo EndProc
                End If
            End If
            ' HolidayN is written only when the holiday check box is ticked. It is "Y" for the
            ' next-day option and "N" otherwise.
            If chkHolidayCheck.Checked = True Then
                If optHolidayNext.Checked = True Then
                    SetParamValue("HolidayN", "Y", Nothing)
                Else
                    SetParamValue("HolidayN", "N", Nothing)
                End If
            End If
        End If

        WriteLog(gPOSID & ":" & _T("日結", "") & ".10")

        ' The day file is DAT\DD<yyyyMMdd>_<store>.TXT for the day being closed. Any existing copy
        ' is deleted so DailyTXNbackup, the FTP upload and the backup copy all see only this run's
        ' output.
        vFileDate = CVDate(vOPDate)
        vDDFile = "DD" & FormatFS(vFileDate, "yyyyMMdd") & "_" & gStoreID & ".TXT"
        vDDFile = App.Path & "\..\DAT\" & vDDFile
        If FileExists(vDDFile) Then
            Kill(vDDFile)
            DoEvents()
        End If

        ' Open-day item rows with TypeNo 999 and RefKPType 'T' are deleted before the day is
        ' stamped. The count is logged.
        cSQL = "delete from orderi"
        cSQL = cSQL & " where OPDate is NULL"
        cSQL = cSQL & " and TypeNo = 999"
        cSQL = cSQL & " and RefKPType = 'T'"

        goFC.Execute(cSQL, vRecAffected)

        WriteLog("清除TGV2訂單資訊品項:" & vRecAffected & "筆")

        ' Open orders on tables whose names start with one of the three listed prefixes, and which
        ' have no check number yet, are voided. Amounts and customer counts are zeroed and the
        ' remark, user and time are recorded. Billed orders (CheckNo not empty) are left alone.
        cSQL = "UPDATE ORDERH SET OrderAmt = 0, CustTotal = 0"
        cSQL = cSQL & " , CustCount01 = 0, CustCount02 = 0, CustCount03 = 0, CustCount04 = 0 "
        cSQL = cSQL & " , Remark = " & QuotStr(_T("作廢(S)", ""), False)
        cSQL = cSQL & " , UserID = " & QuotStr(gUserID, False)
        cSQL = cSQL & " , BillTime = " & QuotStr(Format(Now, "HH:mm"), False)
        cSQL = cSQL & " , UpdDate = " & gGetDate
        cSQL = cSQL & " Where OPDate is NULL "
        cSQL = cSQL & "   and ( TblName like " & QuotStr((_T("測試", "")) & "%", False)
        cSQL = cSQL & "   or TblName like " & QuotStr((_T("試單", "")) & "%", False)
        cSQL = cSQL & "   or TblName like " & QuotStr((_T("離場", "")) & "%", False)
        cSQL = cSQL & " ) "
        cSQL = cSQL & "    AND CheckNo = '' "
        goFC.Execute(cSQL, 0)

        ' The matching items are zeroed in the same way. Remark is listed before Qty in the SET
        ' list, so the original quantity lands in Remark even on engines that apply assignments
        ' from left to right.
        cSQL = "UPDATE ORDERI SET Remark = Qty , Amt = 0 ,  Qty = 0 "
        cSQL = cSQL & " , UpdDate = " & gGetDate
        cSQL = cSQL & " Where OPDate is NULL "
        cSQL = cSQL & "   and ( TblName like " & QuotStr((_T("測試", "")) & "%", False)
        cSQL = cSQL & "   or TblName like " & QuotStr((_T("試單", "")) & "%", False)
        cSQL = cSQL & "   or TblName like " & QuotStr((_T("離場", "")) & "%", False)
        cSQL = cSQL & " ) "
        cSQL = cSQL & "    AND RefCheckNo = '' "
        goFC.Execute(cSQL, 0)


        ' The sequence counters of those same tables are reset, so their next orders start
        ' numbering again.
        cSQL = " Update TBLINFO Set SeqCount = 0 "
        cSQL = cSQL & " Where SeqCount <> 0 "
        cSQL = cSQL & "   and ( TblName like " & QuotStr((_T("測試", "")) & "%", False)
        cSQL = cSQL & "   or TblName like " & QuotStr((_T("試單", "")) & "%", False)
        cSQL = cSQL & "   or TblName like " & QuotStr((_T("離場", "")) & "%", False)
        cSQL = cSQL & " ) "

        goFC.Execute(cSQL, vRecAffected)

        ' DailyNoClear "Y" hands the open day to DailyNotClear and leaves rows unstamped.
        ' Otherwise every open-day row in ORDERH, ORDERI, OCHECK and INVOICE gets the closed date,
        ' which removes it from the "OPDate is NULL" set that all the open-day queries use.
        If sDailyNoClear = "Y" Then
            DailyNotClear(vOPDate)
        Else

            cSQL = "UPDATE ORDERH "
            cSQL = cSQL & " SET OPDate = " & QuotStr(vOPDate, False)
            cSQL = cSQL & " WHERE OPDate is NULL "
            goFC.Execute(cSQL, vRecAffected)

            cSQL = "UPDATE ORDERI "
            cSQL = cSQL & " SET OPDate = " & QuotStr(vOPDate, False)
            cSQL = cSQL & " WHERE OPDate is NULL "

            goFC.Execute(cSQL, vRecAffected)

            cSQL = "UPDATE OCHECK "
            cSQL = cSQL & " SET OPDate = " & QuotStr(vOPDate, False)
            cSQL = cSQL & " WHERE OPDate is NULL "
            goFC.Execute(cSQL, vRecAffected)

            cSQL = "UPDATE INVOICE "
            cSQL = cSQL & " SET OPDate = " & QuotStr(vOPDate, False)
            cSQL = cSQL & " WHERE OPDate is NULL "
            goFC.Execute(cSQL, vRecAffected)

            ' After stamping, all table sequence counters return to 0, and table remarks are
            ' cleared except those marked 'X'.
            cSQL = "UPDATE TBLINFO "
            cSQL = cSQL & " SET SeqCount = 0 "
            cSQL = cSQL & " Where SeqCount > 0 "
            goFC.Execute(cSQL, vRecAffected)

            cSQL = "UPDATE TBLINFO "
            cSQL = cSQL & " SET Remark = '' "
            cSQL = cSQL & " WHERE Remark <> 'X' "
            goFC.Execute(cSQL, vRecAffected)

            ' Status is cleared on every table row. A failure here is ignored so the close can
            ' continue.
            On Error Resume Next
            cSQL = "UPDATE TBLINFO "
            cSQL = cSQL & " SET Status = '' "
            goFC.Execute(cSQL, vRecAffected)
            On Error GoTo ErrProc
        End If

        ' The day-close record uses the code from column 0 of the selected grid row. If row 0 is
        ' selected, the code is empty. A failed write is shown and logged, but the close does not
        ' stop.
        vNo = ""
        If fgDWCode.Row > 0 Then
            vNo = fgDWCode.Item(fgDWCode.Row, 0)
        End If
        If WriteM_Check(vOPDate, vNo) = False Then
            vMsg = _T("寫入日結檔失敗.", "")
            frmMsg.ShowMsg(vMsg, "", False)
            WriteAPLog(App.EXEName, _T("日結作業", ""), vMsg, Nothing)
        End If

        sDailyAutoShift = ""

        If (Not goFC.GetParamValue("DailyAutoShift", sDailyAutoShift)) Then
            sDailyAutoShift = "N"
        Else
            sDailyAutoShift = UCase(sDailyAutoShift)
        End If

        ' With DailyAutoShift "Y", AutoShift runs for the closed date after the day-close record
        ' is written.
        If sDailyAutoShift = "Y" Then
            AutoShift(vOPDate)
        End If

        sDailyResetKPType = ""
        If (Not goFC.GetParamValue("DailyResetKPType", sDailyResetKPType)) Then
            sDailyResetKPType = "N"
        Else
            sDailyResetKPType = UCase(sDailyResetKPType)
        End If
        ' Menu items whose KPType starts with "-" lose the dash, so "-K1" becomes "K1". The SQLite
        ' form keeps the whole rest of the value. The other form keeps at most four characters
        ' after the dash.
        If sDailyResetKPType = "Y" Then
            If goFC.Dscp = DBType.SQLite Then
                sTmp = "Update MenuItem Set KPType = SubStr(KPType, 2) Where KPType like '-%' "
            Else
                sTmp = "Update MenuItem Set KPType = SubString(KPType, 2, 4) Where KPType like '-%' "
            End If
            goFC.Execute(sTmp, 0)

        End If
        ' The TKAPID parameter supplies a value and a remark. The daily resend runs only when the
        ' value is "OCBS" and the remark is "D", both compared without case. vOver holds the
        ' remark until it is reused further down.
        Dim rs3 As FitsRS, sTKAPID As String
        rs3 = goFC.Execute("select * from xxparam where paramid = 'TKAPID' ", 0)
        If rs3.EOF Then
            sTKAPID = ""
            vOver = ""
        Else
            sTKAPID = rs3("ParamValue") & ""
            vOver = rs3("Remark") & ""
        End If

        If UCase(sTKAPID) = "OCBS" And UCase(vOver) = "D" Then
            ResendDaily_OCard(vOPDate)
        End If
        ' DoNotGenDDFile "Y" only stops the day file from being copied to the backup folder.
        ' DailyTXNbackup still runs.
        sDoNotGenDDFile = ""
        If (Not GetParamValue("DoNotGenDDFile", sDoNotGenDDFile, Nothing)) Then
            sDoNotGenDDFile = "N"
        Else
            sDoNotGenDDFile = UCase(sDoNotGenDDFile)
        End If
        ' Stopping here leaves everything already done in place: the advanced date, the stamped
        ' records and the menu backup. Continuing jumps to AfterDDBackup, which skips copying the day file to
        ' the backup folder.
        If DailyTXNbackup(vOPDate, vDDFile) = False Then
            vMsg = _T("產生日交易資料文字檔失敗, 是否繼續作業", "")
            If (frmSure.ShowMsg(vMsg, "", True) = False) Then
                GoTo EndProc
            Else
                GoTo AfterDDBackup
            End If
        End If
        ' The day file is copied into the backup folder under the same name. If the folder is
        ' missing, it is created, falling back to the default folder when creation fails. A failed
        ' copy goes to ErrProc.
        If sDoNotGenDDFile <> "Y" Then
            If DirExists(vBakPath) Then
                FileCopy(vDDFile, vBakPath & "\DD" & FormatFS(vFileDate, "yyyyMMdd") & "_" & gStoreID & ".TXT")
            Else
                On Error Resume Next
                MkDir(vBakPath)
                If Err.Number Then
                    vBakPath = "C:\BK35_SD"
                    MkDir(vBakPath)
                End If
                On Error GoTo ErrProc
                FileCopy(vDDFile, vBakPath & "\DD" & FormatFS(vFileDate, "yyyyMMdd") & "_" & gStoreID & ".TXT")
            End If
        End If
AfterDDBackup:
        ' The production order export runs only when the PO_H table exists. One customer-app code
        ' uses its own export routine.
        If goFC.TableExists("PO_H") Then
            If gvCustApp = "STL" Then
                genProdOrder_STL(vOPDate, vBakPath)
            Else
                genProdOrder(vOPDate, vBakPath)
            End If
        End If
        ' A failed e-invoice backup is only written to the log. The close goes on either way.
        If gvUseInvE = "Y" Then
            If DailyInvEBakup(vOPDate, vBakPath) = False Then
                WriteLog("DailyInvEBackup發生錯誤")
            Else
                WriteLog("DailyInvEBackup.")
            End If
        End If
        'Finish
        vMsg = _T("營業日:", "") & vOPDate
        WriteAPLog(App.EXEName, _T("日結作業完成", ""), vMsg, Nothing)
        WriteLog(_T("日結作業完成", "") & ":" & vMsg)
        ' When auto-advance is on and DailyNoClear is "Y", orders still open are renumbered for
        ' the new day. They are loaded into fg2 sorted by area, table and sequence, and each row
        ' asks GetNextXXNo for a new sequence.
        If chkAutoNewOPdate.Checked Then

            '-------------------重新將訂單單號--------------------
            If sDailyNoClear = "Y" Then
                cSQL = ""
                cSQL = "Select AreaNo, TblNo, TblName, OrderPID, '' as NewOrderPID, CheckNo  "
                cSQL = cSQL & " FROM ORDERH"
                cSQL = cSQL & " WHERE OPDate is NULL "

                cSQL = cSQL & " Order By AreaNo, TblNo, TblSeq "


                FGLoad(fg2, cSQL)
                fg2.AutoSize(0, fg2.Cols - 1)
                DoEvents()

                ' The numbering key is the two-digit area plus the two-digit table, and the date
                ' is the new day as yyyyMMdd. For example, area 1 and table 5 give the key "0105".
                ' If vTblSeq comes back as 3 for table name "A5", the order becomes "A5-3".
                OPDate = FormatFS(NewOPDate, "yyyyMMdd")

                '更新訂單編號
                For iRow = 1 To fg2.Rows - 1
                    vAreaNo = fg2.Item(iRow, 0)
                    vTblNo = fg2.Item(iRow, 1)
                    vTblName = fg2.Item(iRow, 2)
                    vOrderPID = fg2.Item(iRow, 3)
                    vTblSeq = 1
                    cKey = FormatFS(vAreaNo, "00") & FormatFS(vTblNo, "00")
                    ' If numbering fails, that order keeps its old number, a message is shown and
                    ' the loop moves on. On success, the header and its items are both matched by
                    ' the old OrderPID among open-day rows, so they stay linked.
                    If goFC.GetNextXXNo(cKey, OPDate, vTblSeq, vOver) = False Then
                        vMsg = _T("自動編號程序錯誤", "")
                        DisplblMsg(lblMsg, vMsg, 0)
                    Else
                        vNewOrderPID = vTblName & "-" & vTblSeq
                        cSQL = "UPDATE ORDERH "
                        cSQL = cSQL & " SET OrderPID = " & QuotStr(vNewOrderPID, False)
                        cSQL = cSQL & " , OrderDate = " & goFC.QuotDate(NewOPDate)
                        cSQL = cSQL & " , TblSeq = " & vTblSeq
                        cSQL = cSQL & " WHERE OPDate is NULL "
                        cSQL = cSQL & "   AND OrderPID = " & QuotStr(vOrderPID, False)
                        goFC.Execute(cSQL, vRecAffected)

                        cSQL = "UPDATE ORDERI "
                        cSQL = cSQL & " SET OrderPID = " & QuotStr(vNewOrderPID, False)
                        cSQL = cSQL & " , OrderDate = " & goFC.QuotDate(NewOPDate)
                        cSQL = cSQL & " , TblSeq = " & vTblSeq
                        cSQL = cSQL & " WHERE OPDate is NULL "
                        cSQL = cSQL & "   AND OrderPID = " & QuotStr(vOrderPID, False)
                        goFC.Execute(cSQL, vRecAffected)
                    End If
                Next
            End If


            vMsg = _T("營業日從", "") & vOPDate & _T("改設為", "") & NewOPDate
            WriteAPLog(App.EXEName, _T("設定營業日", ""), vMsg, Nothing)
        End If

        ' Import files carry the new day's date in their names. The category update file is
        ' processed and then renamed with an _OK suffix, replacing any older _OK file, whether or
        ' not processing succeeded, so a later close will not load it again.
        vTCFile = App.Path & "\..\DAT\TC" & FormatFS(NewOPDate, "yyyyMMdd") & ".TXT"
        vFTLog = ""
        If FileExists(vTCFile) Then
            If Not ProcTCfile(vTCFile, vFTLog) Then
                vMsg = _T("類別更新檔處理錯誤", "") & vbCrLf
                vMsg = vMsg & _T("請與系統服務人員聯絡", "") & vbCrLf
                vMsg = vMsg & _T("類別更新檔名:", "") & " " & vTCFile
                frmMsg.ShowMsg(vMsg, "", False)
            Else
                vMsg = _T("注意! 已載入類別更新檔:", "") & vTCFile
                vMsg = vMsg & vbCrLf & vFTLog
                frmMsg.ShowMsg(vMsg, "", False)
            End If

            vOver = App.Path & "\..\DAT\" & "TC" & FormatFS(NewOPDate, "yyyyMMdd") & "_OK.TXT"
            If FileExists(vOver) Then Kill(vOver)
            Rename(vTCFile, vOver)
        End If
        In_Count = 0 : In_Err = 0
        vImportFile = App.Path & "\..\DAT\PP" & FormatFS(NewOPDate, "yyyyMMdd") & ".TXT"
        ' PromoL2 is emptied before the promotion file is loaded. The file is renamed to _OK only
        ' when loading succeeds, so a failed file stays in place.
        If FileExists(vImportFile) Then

            cSQL = "delete from promol2 "
            goFC.Execute(cSQL, 0)
            If goFC.LoadText(vImportFile, "PromoL2", In_Count, In_Err, Nothing) = False Then
                vMsg = _T("促銷檔處理錯誤:", "") & vbCrLf
                vMsg = vMsg & _T("檔名:", "") & " " & vImportFile
                frmMsg.ShowMsg(vMsg, "", False)
            Else
                vMsg = _T("已載入促銷檔:", "")
                vMsg = vMsg & _T("檔名:", "") & vImportFile
                frmMsg.ShowMsg(vMsg, "", False)

                vOver = App.Path & "\..\DAT\" & "PP" & FormatFS(NewOPDate, "yyyyMMdd") & "_OK.TXT"
                If FileExists(vOver) Then Kill(vOver)
                Rename(vImportFile, vOver)
            End If

        End If

        ' Price-change files are handled twice: once for the general file and once for the file
        ' tagged with this store's ID. Each is renamed to _OK after processing, even if processing
        ' failed.
        vImportFile = App.Path & "\..\DAT\PC" & FormatFS(NewOPDate, "yyyyMMdd") & ".TXT"
        vNewData = ""
        If FileExists(vImportFile) Then
            If ProcPCfile(vImportFile, vNewData) = False Then
                vMsg = _T("變價檔處理錯誤", "") & vbCrLf
                vMsg = vMsg & _T("請與系統服務人員聯絡", "") & vbCrLf
                vMsg = vMsg & _T("變價檔名:", "") & " " & vImportFile
                frmMsg.ShowMsg(vMsg, "", False)
            Else
                vMsg = _T("注意! 已載入變價檔:", "") & vImportFile
                vMsg = vMsg & vbCrLf & vNewData
                frmMsg.ShowMsg(vMsg, "", False)
            End If
            vOver = App.Path & "\..\DAT\" & "PC" & FormatFS(NewOPDate, "yyyyMMdd") & "_OK.TXT"
            If FileExists(vOver) Then Kill(vOver)
            Rename(vImportFile, vOver)
        End If

        vImportFile = App.Path & "\..\DAT\PC" & FormatFS(NewOPDate, "yyyyMMdd") & "_" & gStoreID & ".TXT"
        vNewData = ""
        If FileExists(vImportFile) Then
            If ProcPCfile(vImportFile, vNewData) = False Then
                vMsg = _T("變價檔處理錯誤", "") & vbCrLf
                vMsg = vMsg & _T("請與系統服務人員聯絡", "") & vbCrLf
                vMsg = vMsg & _T("變價檔名:", "") & " " & vImportFile
                frmMsg.ShowMsg(vMsg, "", False)
            Else
                vMsg = _T("注意! 已載入變價檔:", "") & vImportFile
                vMsg = vMsg & vbCrLf & vNewData
                frmMsg.ShowMsg(vMsg, "", False)
            End If
            vOver = App.Path & "\..\DAT\" & "PC" & FormatFS(NewOPDate, "yyyyMMdd") & "_" & gStoreID & "_OK.TXT"
            If FileExists(vOver) Then Kill(vOver)
            Rename(vImportFile, vOver)
        End If

        ' Customer points are calculated only when gdVIPPointRate is positive. Errors are only
        ' written to the log.
        If gdVIPPointRate > 0 Then
            If CalCustPoint(vOPDate) = False Then
                WriteAPLog(App.EXEName, _T("本店集點", ""), _T("有錯誤發生", ""), Nothing)
            End If
        End If
        ' Changed customers are exported to DDCD<yyMMdd>_<store>.TXT. The start date comes from
        ' the registry. If none is stored, or it is not a date, the closed date is used when the
        ' Cust table has rows, and the export is skipped when it is empty.
        vSendName = App.Path & "\..\DAT\" & "DDCD" & FormatFS(vOPDate, "yyMMdd") & "_" & gStoreID & ".TXT"

        vLastDate = GetSetting("AP7", "AP209", "DDCustLastDate", "")
        If vLastDate = "" Or Not IsDate(vLastDate) Then
            vSQL = "Select Count(*) as cc From Cust"
            rs = goFC.Execute(vSQL, 0)
            vTotalR = ValFS(rs("cc") & "")
            If vTotalR > 0 Then
                vLastDate = vOPDate
            Else
                vLastDate = ""
            End If
        End If
        ' Customers created or updated on or after that date are written to CSV. After a
        ' successful write, the closed date becomes the new start date, so the next close sends
        ' only later changes. A failed copy to the backup folder is ignored.
        If vLastDate <> "" Then
            cSQL = " SELECT CustNO, CustName , CustSName, CustSex, IDNo, BirthDate, "
            cSQL = cSQL & "   Tel1, Tel2, Mobile, Fax, IsuDate,"
            cSQL = cSQL & "   FirstDate, GoodThru,  Contact,"
            cSQL = cSQL & "   TPoint, PointValidDate, "
            cSQL = cSQL & "   WWW, "
            cSQL = cSQL & "   PreAmt, TBonusAmt, Remark, CustMark,"
            cSQL = cSQL & "   Zip, BillAddr1, BillAddr2,"
            cSQL = cSQL & "   EMail, Dept, Title , BNo, "
            cSQL = cSQL & "   DiscRate, Remark1, OldCustNO , FmComID "
            cSQL = cSQL & "  From CUST "
            cSQL = cSQL & "  WHERE FileDate >= " & goFC.QuotDate(vLastDate)
            cSQL = cSQL & "    OR UpdDate >= " & goFC.QuotDate(vLastDate)
            cSQL = cSQL & "  Order By CustNo "
            rs = goFC.Execute(cSQL, 0)
            If rs.EOF = False Then

                If rs.WriteToCSV(vSendName, "", False) = False Then
                    vMsg = _T("客戶資料轉出失敗", "")
                    WriteAPLog(App.EXEName, "DDCust", vMsg, Nothing)
                    DisplblMsg(lblMsg, vMsg, 0)
                Else
                    SaveSetting("AP7", "AP209", "DDCustLastDate", vOPDate)
                End If

                On Error Resume Next
                FileCopy(vSendName, vBakPath & "\" & "DDCD" & FormatFS(vOPDate, "yyMMDD") & "_" & gStoreID & ".TXT")
                On Error GoTo ErrProc

            End If
        End If

        ' A full customer backup overwrites CustBak.TXT in the backup folder each time it runs. It
        ' runs when the point rate is non-zero or gsBatchKey is "XX", and the operator is reminded
        ' to copy it to removable media.
        If gdVIPPointRate <> 0 Or gsBatchKey = "XX" Then
            vBakFile = vBakPath & "\CustBak.TXT"
            vSQL = "SELECT CustNO, CustName, CustSName, "
            vSQL = vSQL & " CustSex, IDNo, BirthDate, Tel1,"
            vSQL = vSQL & "   Tel2, Mobile, IsuDate, FirstDate, GoodThru, LastDate,"
            vSQL = vSQL & "   TPoint, PointValidDate, TBonusAmt, BonusAmtValidDate,"
            vSQL = vSQL & "   Zip, BillAddr1, BillAddr2,"
            vSQL = vSQL & "   BNo, DiscRate,  EMail, FmComID, CustMark,"
            vSQL = vSQL & "   Remark1, Remark2, Remark, UserID,"
            vSQL = vSQL & "   UpdUserID , FileDate, UpdDate"
            vSQL = vSQL & " From CUST"
            vSQL = vSQL & "   ORDER BY CustNo"
            rs = goFC.Execute(vSQL, 0)

            If rs.EOF = False Then
                If rs.WriteToCSV(vBakFile, "", False) = False Then
                    vMsg = _T("客戶資料轉出失敗", "")
                    WriteAPLog(App.EXEName, "CustPoint", vMsg, Nothing)
                    frmMsg.ShowMsg(vMsg, "", False)
                Else
                    vMsg = _T("客戶資料檔已備份到:", "") & vBakFile & ", " & _T("請務必備份到隨身碟!!", "")
                    frmMsg.ShowMsg(vMsg, "", False)
                End If
            End If

        End If

        ' If the uploader folder exists, the uploader is started with the closed date, with its
        ' slashes turned into dashes.
        If DirExists("C:\GoBK") Then
            vMsg = "上傳雲端平台,營業日:" & Replace(vOPDate, "/", "-")
            StartProg("C:\GoBK\ddpost.exe", Replace(vOPDate, "/", "-"), 0)
            WriteLog(vMsg)
        End If

        Me.Cursor = System.Windows.Forms.Cursors.Default
        ' The closed date is saved under BK3\BK0209. The printer-format check box is passed as "Y"
        ' or empty to the daily report and saved under AP7\AP209.
        SaveSetting("BK3", "BK0209", "OPDate", vOPDate)
        DoEvents()

        If (chkTM88form.Checked = True) Then
            fmAP301.PrintDailyRpt(vOPDate, "Y", False)
            SaveSetting("AP7", "AP209", "TM88form", "Y")
        Else
            fmAP301.PrintDailyRpt(vOPDate, "", False)
            SaveSetting("AP7", "AP209", "TM88form", "N")
        End If

        DoEvents()
        WriteLog(_T("日報作業完成", ""))

        ' The registry export goes to Reg_<computer name>.TXT in the backup folder. An older file
        ' is deleted first, and a failure is only logged.
        vBakFile = vBakPath & "\Reg_" & My.Computer.Name & ".TXT"
        If FileExists(vBakFile) Then Kill(vBakFile)
        If GetCurrentKeyToFile(vBakFile) = False Then
            vMsg = _T("Reg存檔失敗:", "") & vBakFile
            WriteAPLog(App.EXEName, _T("日結作業", ""), vMsg, Nothing)
        End If

        DailyIDMenuBackup(vBakPath & "\" & "IDMENU")

        On Error Resume Next
        ' The punch log is chosen by the current clock month, not by the business date. Copy
        ' errors are ignored, for example when that month has no log.
        FileCopy(App.Path & "\..\DAT\BKPunch" & FormatFS(Date.Now, "yyyyMM") & ".Log", vBakPath & "\BKPunch" & FormatFS(Date.Now, "yyyyMM") & ".Log")
        On Error GoTo ErrProc

        If True Then
            vSendPL = ""
            If (Not GetParamValue("BKSendPL", vSendPL, Nothing)) Then
                vSendPL = "N"
            Else
                vSendPL = UCase(vSendPL)
            End If
            ' With BKSendPL "Y", punch-card rows for the day before the closed date (vOPDate2, as
            ' yyyy-MM-dd) are exported. The file is named after the closed date, and a QRYDATE_
            ' header line is written before the CSV rows.
            If vSendPL = "Y" Then
                WriteLog("BKSendPL=Y")
                vOPDate2 = DateAdd(DateInterval.Day, -1, CVDate(vOPDate))
                vOPDate2 = FormatFS(vOPDate2, "yyyy-MM-dd")

                sSendFile = App.Path & "\..\DAT\PL" & FormatFS(vOPDate, "yyyyMMdd") & "_" & gStoreID & ".txt"
                vSQL = "SELECT " & QuotStr(gStoreID, False) & " as StoreID, "
                vSQL = vSQL & " OPDate  , ListNo , GrpID , "
                vSQL = vSQL & " UserID , UserName , "
                vSQL = vSQL & " CardTime1 , CardTime2 , CardTime3 , "
                vSQL = vSQL & " CardTime4 , CardTime5 , CardTime6 , "
                vSQL = vSQL & " WorkHour , CheckFlag , Remark , "
                vSQL = vSQL & " FileDate , UpdDate  From PunchCard"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(vOPDate2)
                vSQL = vSQL & " ORDER BY RNo"
                rs = goFC.Execute(vSQL, 0)
                If rs.EOF = False Then
                    vQryDate = "QRYDATE_" & vOPDate2 & "," & vOPDate2
                    WriteText(vQryDate, sSendFile, Nothing)
                    bSave = rs.WriteToCSV(sSendFile, "", True)
                    If bSave = False Then
                        vMsg = _T("分店出勤資料檔產生失敗:", "") & sSendFile
                        WriteAPLog(App.EXEName, _T("日結作業", ""), vMsg, Nothing)
                    End If
                End If
            End If
        End If

        vSendLL = ""
        If (Not GetParamValue("BKSendLL", vSendLL, Nothing)) Then
            vSendLL = "N"
        Else
            vSendLL = UCase(vSendLL)
        End If
        ' With BKSendLL "Y", application log rows whose ActionID equals the closed date as
        ' yyyy-MM-dd are exported to LL<yyyyMMdd>_<store>.txt. A failure is only logged.
        If vSendLL = "Y" Then
            WriteLog("BKSendLL=Y")
            vID = FormatFS(vOPDate, "yyyy-MM-dd")
            sSendFile = App.Path & "\..\DAT\LL" & FormatFS(vID, "yyyyMMdd") & "_" & gStoreID & ".txt"

            vSQL = "SELECT UserID, LoginWS, ProgID, "
            vSQL = vSQL & " ActionID, LogMsg, Remark, FileDate "
            vSQL = vSQL & " From xxAPLOG"
            vSQL = vSQL & " Where ActionID = " & QuotStr(vID, False)
            vSQL = vSQL & " ORDER BY RNo"
            rs = goFC.Execute(vSQL, 0)
            If rs.EOF = False Then
                bSave = rs.WriteToCSV(sSendFile, True, False)
                If bSave = False Then
                    vMsg = _T("分店作業記錄檔產生失敗:", "") & sSendFile
                    WriteAPLog(App.EXEName, _T("日結作業", ""), vMsg, Nothing)
                End If
            End If
        End If

        '-------------------清除點單 ----------------------'
        ClearOrderDOM(vOPDate)

        ' When gvInvE is "Y", InvE rows dated more than 90 days before the closed date are
        ' deleted. Closing day N removes rows with OPDate earlier than N minus 90.
        If gvInvE = "Y" Then
            vDelDate = DateAdd("d", -90, CVDate(vOPDate))
            vDelDateStr = FormatFS(vDelDate, "YYYY/MM/DD")
            vSQL = "Delete FROM InvE "
            vSQL = vSQL & " WHERE OPDate < " & goFC.QuotDate(vDelDateStr)
            goFC.Execute(vSQL, vRecAffected)
        End If
        vMsg = _T("營業日從", "") & vOPDate & _T("改設為", "") & NewOPDate
        WriteAPLog(App.EXEName, _T("設定營業日", ""), vMsg, Nothing)


        vMsg = _T("日結作業完成", "")
        WriteLog(vMsg)
        vMsg = _T("日結作業完成", "") & vbCrLf
        If chkAutoNewOPdate.Checked Then
            vMsg = vMsg & _T("設定新營業日期:", "") & NewOPDate
        End If
        ' On the POS whose ID matches the store ID, and only when the AutoSC ini WorkMode is
        ' "POS", the operator is told to wait for the upload before shutting down.
        If gPOSID = gStoreID Then
            If UCase(getIni("C:\AutoSC\AutoSC.ini", "Param", "WorkMode")) = "POS" Then
                vMsg = vMsg & vbCrLf & _T("請等待資料上傳作業完成再關機", "")
            End If
        End If

        sEDCType = GetSetting("AP7", "IP", "EDC_Type", "")
        sEDCType = Trim(sEDCType)
        '======================================================
        '結帳清機
        '======================================================
        Select Case gvCustApp

            ' Card terminal settlement runs only for SELLAVIA. A failure just tells the operator
            ' to settle by hand.
            Case "SELLAVIA"
                ' Card terminal settlement uses the terminal type saved under AP7\IP\EDC_Type,
                ' with spaces trimmed.
                Dim oFmedc As New fmEDC
                If oFmedc.ProcSettlement(sEDCType) = False Then
                    frmMsg.ShowMsg("結帳清機失敗,請手動操作卡機", "", False)

                End If
        End Select
        ' The completion summary built above, including the new date when auto-advance is on, is
        ' shown here before any upload starts.
        If NewOPDate <> "" Then
            frmMsg.ShowMsg(vMsg, "", False)
        End If

        ' If BKsendBHQ is "Y" but APSendHQ.exe is missing, the flag is cleared so the upload
        ' section below is skipped. The missing file is logged and shown.
        sBK3sendHQ = App.Path & "\APSendHQ.exe"
        If sBKsendBHQ = "Y" Then

            If FileExists(sBK3sendHQ) = False Then
                sBKsendBHQ = ""
                vMsg = _T("檔案找不到", "") & sBK3sendHQ
                WriteLog(vMsg)
                WriteAPLog(App.EXEName, "SendHQ", vMsg, Nothing)
                frmMsg.ShowMsg(vMsg, "", False)
            End If
        End If

        ' There are two upload paths. The silent-send setting uses the built-in FTP client.
        ' Otherwise APSendHQ.exe is run and this routine waits for it to finish.
        If sBKsendBHQ = "Y" Then
            If GetSetting("BK3", "BKSendBHQ", "chkAutoSilentSend", "") = "Y" Then
                vSendName = "DD" & FormatFS(vFileDate, "yyyyMMdd") & "_" & gStoreID & ".TXT"
                vMsg = "日結時自動傳送.." & vSendName
                WriteLog(vMsg)
                vFTP = New FitsFTP
                vFTPRet = ""

                ' FTP order is Open, then ChDir to SendDir, then one PutFile per file. If Open or
                ' ChDir fails, the run goes to EndProc, which skips the later uploads and the
                ' follow-up steps.
                If vFTP.Open = False Then
                    vMsg = _T("無法開啟FTP 伺服器", "")
                    WriteLog(vMsg)
                    WriteAPLog(App.EXEName, _T("FTP傳送", ""), vMsg, Nothing)
                    frmMsg.ShowMsg(vMsg, "", False)
                    GoTo EndProc
                Else
                    If vFTP.ChDir(vFTP.SendDir) = False Then
                        vMsg = "ftp Error:" & vFTP.ErrorMesssage
                        WriteLog(vMsg)
                        WriteAPLog(App.EXEName, _T("FTP傳送", ""), vMsg, Nothing)
                        frmMsg.ShowMsg(vMsg, "", False)
                        GoTo EndProc
                    Else
                        ' After a successful upload, the DD file is moved into the LOG folder,
                        ' replacing any copy already there. If there is no LOG folder, the file is
                        ' deleted. After a failed upload it stays in DAT.
                        If vFTP.PutFile(App.Path & "\..\DAT\" & vSendName, CStr(vSendName), vFTPRet) = False Then
                            vMsg = vFTPRet & "=>無法上傳"
                            WriteLog(vMsg)
                            WriteAPLog(App.EXEName, _T("FTP傳送", ""), vMsg, Nothing)

                        Else
                            vMsg = _T("FTP傳送完成:", "") & vSendName
                            WriteLog(vMsg)
                            WriteAPLog(App.EXEName, _T("FTP傳送", ""), vMsg, Nothing)
                            vLogDir = App.Path & "\..\LOG"
                            vDatFile = App.Path & "\..\DAT\" & vSendName
                            vLogFile = App.Path & "\..\LOG\" & vSendName

                            If DirExists(vLogDir) Then
                                If FileExists(vLogFile) Then
                                    Kill(vLogFile) : DoEvents()
                                    WriteLog("Move to " & vLogDir)
                                    IO.File.Move(vDatFile, vLogFile)
                                Else
                                    WriteLog("Move to " & vLogDir)
                                    IO.File.Move(vDatFile, vLogFile)
                                End If
                            Else
                                Kill(vDatFile)
                            End If
                        End If
                    End If
                    ' The customer, punch-card and activity files are uploaded only if they exist.
                    ' Each one is deleted after a successful upload, and a failure is only logged.
                    vSendName = "DDCD" & FormatFS(vFileDate, "yyMMDD") & "_" & gStoreID & ".TXT"
                    If FileExists(App.Path & "\..\DAT\" & vSendName) Then
                        If vFTP.PutFile(App.Path & "\..\DAT\" & vSendName, CStr(vSendName), vFTPRet) = False Then
                            vMsg = vFTPRet

                            WriteLog(vMsg)
                            WriteAPLog(App.EXEName, _T("FTP傳送", ""), vMsg, Nothing)
                        Else
                            vMsg = _T("FTP傳送完成:", "") & vSendName
                            WriteLog(vMsg)
                            WriteAPLog(App.EXEName, _T("FTP傳送", ""), vMsg, Nothing)
                            Kill(App.Path & "\..\DAT\" & vSendName)
                        End If
                    End If
                    vSendName = "PL" & FormatFS(vFileDate, "yyyyMMdd") & "_" & gStoreID & ".TXT"
                    If FileExists(App.Path & "\..\DAT\" & vSendName) Then
                        If vFTP.PutFile(App.Path & "\..\DAT\" & vSendName, CStr(vSendName), vFTPRet) = False Then
                            vMsg = vFTPRet
                            WriteAPLog(App.EXEName, _T("FTP傳送", ""), vMsg, Nothing)
                        Else
                            vMsg = _T("FTP傳送完成:", "") & vSendName
                            WriteAPLog(App.EXEName, _T("FTP傳送", ""), vMsg, Nothing)
                            Kill(App.Path & "\..\DAT\" & vSendName)
                        End If
                    End If
                    vSendName = "LL" & FormatFS(vFileDate, "yyyyMMdd") & "_" & gStoreID & ".TXT"
                    If FileExists(App.Path & "\..\DAT\" & vSendName) Then
                        If vFTP.PutFile(App.Path & "\..\DAT\" & vSendName, CStr(vSendName), vFTPRet) = False Then
                            vMsg = vFTPRet
                            WriteAPLog(App.EXEName, _T("FTP傳送", ""), vMsg, Nothing)
                        Else
                            vMsg = _T("FTP傳送完成:", "") & vSendName
                            WriteAPLog(App.EXEName, _T("FTP傳送", ""), vMsg, Nothing)
                            Kill(App.Path & "\..\DAT\" & vSendName)
                        End If
                    End If

                    ' For the second host, the DD file is looked for first in LOG, where a
                    ' successful upload moved it, and then in DAT. The menu file is always read
                    ' from DAT, where the BKsendBHQ mode wrote it earlier.
                    If GetSetting("BK3", "BKSendBHQ", "chkSendHostIP2", "") = "Y" Then
                        vSendName = "DD" & FormatFS(vFileDate, "yyyyMMdd") & "_" & gStoreID & ".TXT"
                        vLogDir = App.Path & "\..\LOG"
                        vDatFile = App.Path & "\..\DAT\" & vSendName
                        vLogFile = App.Path & "\..\LOG\" & vSendName
                        Dim vSendFile As String = ""
                        If FileExists(vLogFile) Then
                            vSendFile = vLogFile
                        ElseIf FileExists(vDatFile) Then
                            vSendFile = vDatFile
                        End If
                        sMenuBackup = App.Path & "\..\DAT\DDMenu_" & gStoreID & ".TXT"
                        FTPSendHost2(sMenuBackup, vSendFile)
                    End If


                    vMsg = _T("FTP傳送完成", "")
                    frmMsg.ShowMsg(vMsg, "", False)
                    ' After the FTP uploads, two customer-app codes each run an extra step: one
                    ' starts APSendHQ.exe, and the other loads menu data for the new day.
                    If gvCustApp = "STL" Then ShellAndWait(sBK3sendHQ, 1, 0)
                    If gvCustApp = "DORRALIO" Then LoadMenuSS(NewOPDate)
                End If
            Else
                ShellAndWait(sBK3sendHQ, 1, 0)
            End If

        End If
        End

' Every early stop and every error ends up here. The timer, button, form and cursor are restored
' with errors ignored. A full run never gets here, because the End statement above terminates the
' application.
EndProc:

        On Error Resume Next
        Timer1.Enabled = True
        cmdExec.Visible = True
        Enabled = True
        Cursor = System.Windows.Forms.Cursors.Default
        Exit Sub

ErrProc:
        ' The error is logged under this routine's name, and then the form is restored through
        ' EndProc.
        ErrorProc("cmdExec_Click")
        GoTo EndProc
        Resume Next

    End Sub
End Class
