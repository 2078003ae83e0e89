' Backs up a fixed set of menu, code, parameter and user tables to text files, fills form controls
' from the parameter store or the registry, writes checkbox states back, widens or adds columns in
' the database and initializes the program's globals. Controls are matched by name: a container
' prefix (pnl, tab, pag, grp) makes the panel scanners recurse, and for chk/txt controls the
' characters from the fourth one on become the parameter or registry key. initParamPanel,
' SetChkParam and UpdDB go through the global goFC, which InitAP7Prog assigns, so InitAP7Prog has
' to run before them. Checkbox values are saved as "Y" or an empty string, and only "Y" counts as
' checked when reading back.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Module bmBK3
	
	
    ''' <summary>
    ''' Exports each table, ordered by its key, to &lt;table&gt;.TXT in pvBakDir. Returns False on a
    ''' directory, connection, file-write or runtime error; write failures are logged.
    ''' </summary>
    Public Function DailyIDMenuBackup(ByVal pvBakDir As String) As Object
        '備份ID_MENU,ID_POGG傳至伺服器目錄
        On Error GoTo errHand
        Dim loConn As ADODB.Connection
        Dim loFC As FitsConnection
        Dim loRS As FitsRS
        ' All three are Object, because As Object applies to every name in the list; with Option
        ' Strict Off they are late bound.
        Dim vBakDir, vBakFile, vBakName As Object
        Dim sMsgStr As String = "" '彙整回傳訊息
        ' The return type is Object, but only Booleans are assigned, so any early Exit Function
        ' returns a boxed False.
        DailyIDMenuBackup = False
        '匯出ID_MENU為TXT,並存至備份目錄
        vBakDir = pvBakDir
        ' Resume Next keeps a failing MkDir from jumping to errHand; the second DirExists check
        ' decides whether to give up.
        On Error Resume Next
        If DirExists(vBakDir) = False Then MkDir(vBakDir)
        If DirExists(vBakDir) = False Then Exit Function

        On Error GoTo errHand
        loConn = New ADODB.Connection
        ' A failed connect is logged and returns False without touching any backup file.
        If ConnectADO(gIDMENUCNTSTR, loConn, 10) = False Then
            WriteAPLog(App.EXEName, "DailyIDMenuBackup", "Connect_IDMENU_Fail", Nothing)
            Exit Function
        End If

        ' Every query below goes through this one wrapper on the same open connection.
        loFC = New FitsConnection(loConn, gIDMENUCNTSTR)

        vBakName = "ID_APSYS"
        vBakFile = vBakDir & "\" & vBakName & ".TXT"
        ' vSQL is declared outside this method and each table block overwrites it completely
        ' before executing.
        vSQL = "SELECT  APID, APName, ServerPath,"
        vSQL = vSQL & " ClientPath, ClientEXEPath,ADOCntStr, DBPWD, "
        vSQL = vSQL & " DBServer, DBName, Remark"
        vSQL = vSQL & " From ID_APSYS"
        vSQL = vSQL & " Order BY APID "
        ' Under On Error GoTo errHand, a runtime error from Execute skips every remaining table
        ' and returns False.
        loRS = loFC.Execute(vSQL, 0)
        ' An empty table produces no file and no message, so any earlier ID_APSYS.TXT in the
        ' folder is left as it was, and the result can still be True.
        If loRS.EOF = False Then
            ' Each failing table appends a line, e.g. failures on ID_MENU and ID_USER give two
            ' lines in one log entry, written once at the end.
            If loRS.WriteToCSV(vBakFile, "", False) = False Then sMsgStr = sMsgStr & vbNewLine & vBakName & _T("轉出錯誤", "")
        End If

        vBakName = "ID_MENU"
        vBakFile = vBakDir & "\" & vBakName & ".TXT"
        vSQL = "SELECT APID, MenuNo, Caption, Remark "
        vSQL = vSQL & " From ID_MENU"
        vSQL = vSQL & " Order By APID, MenuNo"
        loRS = loFC.Execute(vSQL, 0)
        If loRS.EOF = False Then
            If loRS.WriteToCSV(vBakFile, "", False) = False Then sMsgStr = sMsgStr & vbNewLine & vBakName & _T("轉出錯誤", "")
        End If

        vBakName = "ID_MENUITEM"
        vBakFile = vBakDir & "\" & vBakName & ".TXT"
        vSQL = "SELECT APID, MenuNo, ItemNo, ProgID, Remark "
        vSQL = vSQL & " From ID_MENUITEM"
        vSQL = vSQL & " Order By APID, MenuNo, ItemNo "
        loRS = loFC.Execute(vSQL, 0)
        If loRS.EOF = False Then
            If loRS.WriteToCSV(vBakFile, "", False) = False Then sMsgStr = sMsgStr & vbNewLine & vBakName & _T("轉出錯誤", "")
        End If

        vBakName = "ID_PROG"
        vBakFile = vBakDir & "\" & vBakName & ".TXT"
        vSQL = "SELECT APID, ProgID, ProgName, ProgType , Remark"
        vSQL = vSQL & " From ID_PROG"
        vSQL = vSQL & " Order By APID, ProgID "
        loRS = loFC.Execute(vSQL, 0)
        If loRS.EOF = False Then
            If loRS.WriteToCSV(vBakFile, "", False) = False Then sMsgStr = sMsgStr & vbNewLine & vBakName & _T("轉出錯誤", "")
        End If

        '代碼
        vBakName = "xxCODETYPE"
        vBakFile = vBakDir & "\" & vBakName & ".TXT"
        vSQL = "SELECT CodeType, CodeDscp, SysFlag, CodeLen"
        vSQL = vSQL & " FROM xxCODETYPE ORDER BY CodeType"
        loRS = loFC.Execute(vSQL, 0)
        If loRS.EOF = False Then
            If loRS.WriteToCSV(vBakFile, "", False) = False Then sMsgStr = sMsgStr & vbNewLine & vBakName & _T("轉出錯誤", "")
        End If

        vBakName = "xxCODE"
        vBakFile = vBakDir & "\" & vBakName & ".TXT"
        vSQL = "SELECT CodeType, Code, Dscp, Remark"
        vSQL = vSQL & " FROM xxCODE  ORDER BY CodeType, Code"
        loRS = loFC.Execute(vSQL, 0)
        If loRS.EOF = False Then
            If loRS.WriteToCSV(vBakFile, "", False) = False Then sMsgStr = sMsgStr & vbNewLine & vBakName & _T("轉出錯誤", "")
        End If

        '參數
        vBakName = "xxPARAM"
        vBakFile = vBakDir & "\" & vBakName & ".TXT"
        vSQL = "SELECT ParamID, ParamName, ParamValue, Remark"
        vSQL = vSQL & " FROM xxPARAM  ORDER BY ParamID"
        loRS = loFC.Execute(vSQL, 0)
        If loRS.EOF = False Then
            If loRS.WriteToCSV(vBakFile, "", False) = False Then sMsgStr = sMsgStr & vbNewLine & vBakName & _T("轉出錯誤", "")
        End If

        '群組,使用者,權限
        vBakName = "ID_GRP"
        vBakFile = vBakDir & "\" & vBakName & ".TXT"
        vSQL = "SELECT GrpID, GrpName, Remark"
        vSQL = vSQL & " From ID_GRP"
        vSQL = vSQL & " ORDER BY GrpID"
        loRS = loFC.Execute(vSQL, 0)
        If loRS.EOF = False Then
            If loRS.WriteToCSV(vBakFile, "", False) = False Then sMsgStr = sMsgStr & vbNewLine & vBakName & _T("轉出錯誤", "")
        End If

        vBakName = "ID_USER"
        vBakFile = vBakDir & "\" & vBakName & ".TXT"
        vSQL = "SELECT GrpID, UserID, UserName, "
        vSQL = vSQL & "   UserPwd, LoginWS, PwdUpdDate, FreezeDate,"
        vSQL = vSQL & "   Remark"
        vSQL = vSQL & " From ID_USER"
        vSQL = vSQL & "   ORDER BY GrpID, UserID"
        loRS = loFC.Execute(vSQL, 0)
        If loRS.EOF = False Then
            If loRS.WriteToCSV(vBakFile, "", False) = False Then sMsgStr = sMsgStr & vbNewLine & vBakName & _T("轉出錯誤", "")
        End If

        vBakName = "ID_RIGHT"
        vBakFile = vBakDir & "\" & vBakName & ".TXT"
        vSQL = "SELECT GrpID, APID, ProgID, "
        vSQL = vSQL & " RFlag, AFlag, DFlag, UFlag,"
        vSQL = vSQL & " QFlag , PFlag, CFlag, Remark"
        vSQL = vSQL & " From ID_RIGHT"
        vSQL = vSQL & " ORDER BY GrpID, APID, ProgID"
        loRS = loFC.Execute(vSQL, 0)
        If loRS.EOF = False Then
            If loRS.WriteToCSV(vBakFile, "", False) = False Then sMsgStr = sMsgStr & vbNewLine & vBakName & _T("轉出錯誤", "")
        End If


        ' True means every query ran and every WriteToCSV succeeded. Collected write messages are
        ' logged and the result stays False.
        If sMsgStr = "" Then
            DailyIDMenuBackup = True
        Else
            WriteAPLog(App.EXEName, "DailyIDMenuBackup", sMsgStr, Nothing)
        End If
' Reached on success and after errHand; Resume Next lets cleanup finish even if closing fails.
' State 0 is the ADO closed state, so only an open connection is closed.
endFunc:
        On Error Resume Next
        loRS = Nothing
        loFC = Nothing
        If Not loConn Is Nothing Then
            If loConn.State <> 0 Then loConn.Close()
        End If
        loConn = Nothing
        Exit Function
errHand:
        ErrorProc("bmBK3_DailyIDMenuBackup")
        GoTo endFunc
        Resume Next
    End Function
    Public Sub initParamPanel(ByVal pPanel As System.Windows.Forms.Control)
        '利用Param initial Panel 上的 Control Objects
        '對象:check, text

        On Error GoTo ErrHand
        Dim sKeyItem As String = ""
        Dim sParamCode As String
        Dim sParamValue As String = ""
        Dim oObj As System.Windows.Forms.Control
        Dim oChk As System.Windows.Forms.CheckBox
        Dim oTxt As System.Windows.Forms.TextBox

        ' Walks one level of Controls; container-prefixed children are handled by a recursive
        ' call, so nesting depth is unlimited.
        For Each oObj In pPanel.Controls
            ' The container prefix test is case-insensitive, but the chk and txt tests below are
            ' case-sensitive, so a control named "CHKx" is skipped.
            Select Case VB.LCase(LeftFS(oObj.Name, 3))
                Case "pnl", "tab", "pag", "grp"
                    '對象為Panel,SSTab,PictureBox,GroupBox, 則進入遞迴,再往下 SCAN一層
                    initParamPanel(oObj)

                Case Else

                    '處理 checkbox textbox
                    If TypeOf oObj Is System.Windows.Forms.CheckBox Then
                        oChk = oObj
                        If LeftFS(oChk.Name, 3) = "chk" Then

                            ' Key is the name from the fourth character on, e.g. chkAutoBak reads
                            ' parameter "AutoBak".
                            sParamCode = VB.Mid(oChk.Name, 4)
                            sKeyItem = "ParamID:" & sParamCode

                            ' When the lookup fails the control keeps whatever value it already
                            ' had.
                            If goFC.GetParamValue(sParamCode, sParamValue) = False Then
                                Continue For
                            End If


                            ' Only "Y" or "y" changes the box; any other value leaves it as it
                            ' was, so a box checked at design time stays checked.
                            If VB.UCase(sParamValue) = "Y" Then oChk.Checked = True

                        End If

                   
                    ElseIf TypeOf oObj Is System.Windows.Forms.TextBox Then
                        oTxt = oObj
                        If LeftFS(oTxt.Name, 3) = "txt" Then

                            sParamCode = VB.Mid(oTxt.Name, 4)
                            sKeyItem = "ParamID:" & sParamCode

                            If goFC.GetParamValue(sParamCode, sParamValue) = False Then
                                Continue For
                            End If


                            ' The stored value replaces the text as-is, including an empty value.
                            oTxt.Text = sParamValue
                        End If

                    End If
            End Select
        Next
endFunc:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("initParamPanel")
        GoTo endFunc
        Resume Next
    End Sub


    Public Sub LoadChkSetting(ByVal poCheckBox As System.Windows.Forms.CheckBox, Optional ByVal psEXEName As String = "")
        '-------------------------------------------------------------------------------
        ' Function: LoadChkSetting
        ' Description: 相依物件
        '20141017 下次執行時記錄上次設定 取代原script xcheckbox.js
        '------------------------------------------------------------------------------- 
        On Error GoTo ErrHand
        Dim sProgID, sRegSubKey, sRegGroupItem As String
        Dim sValue As String

        ' An empty psEXEName means the running executable's name is used as the AP7 subkey.
        If psEXEName = "" Then
            sRegSubKey = App.EXEName
        Else
            sRegSubKey = psEXEName
        End If


        ' The key drops the first three characters without checking for a chk prefix.
        sRegGroupItem = VB.Mid(poCheckBox.Name, 4)
        ' GetSetting without a default returns an empty string for a missing key, which falls
        ' through to the BK3 lookup.
        sValue = GetSetting("AP7", sRegSubKey, sRegGroupItem)

        ' Order: AP7\<subkey>\<name minus prefix> first; only when that is not "Y" is
        ' BK3\<getBKProgID result>\<full control name> checked.
        If sValue = "Y" Then
            poCheckBox.Checked = True
        Else
            sProgID = getBKProgID(sRegSubKey)
            sValue = GetSetting("BK3", sProgID, poCheckBox.Name)
            If sValue = "Y" Then
                poCheckBox.Checked = True
            Else
                ' Unlike the panel scanners, this clears the box explicitly when neither location
                ' holds "Y".
                poCheckBox.Checked = False
            End If

        End If

EndFunc:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("LoadChkSetting")
        GoTo EndFunc
        Resume Next
    End Sub

    Public Sub initRegistryPanel(ByVal pPanel As System.Windows.Forms.Control, Optional ByVal psRegProgID As String = "")
        '利用registry initial Panel 上的 Control Objects
        '對象:check, text

        On Error GoTo ErrHand
        Dim sKeyItem As String = ""
        Dim sRegGroupItem As String
        Dim sRegSubKey, sKeyItemValue As String
        Dim oObj As System.Windows.Forms.Control
        Dim oChk As System.Windows.Forms.CheckBox
        Dim oTxt As System.Windows.Forms.TextBox
        Dim sValue As String = ""

        '20140317 預防某些程式未使用標準的Registry Key, 所以加此參數，確保正常Initialize
        If psRegProgID = "" Then
            sRegSubKey = App.EXEName
        Else
            sRegSubKey = psRegProgID
        End If

        ' Same traversal and naming rules as initParamPanel, but values come from the AP7 registry
        ' section instead of the parameter store.
        For Each oObj In pPanel.Controls
            Select Case VB.LCase(LeftFS(oObj.Name, 3))
                Case "pnl", "tab", "pag", "grp"
                    '對象為Panel,SSTab,PictureBox,GroupBox, 則進入遞迴,再往下 SCAN一層
                    initRegistryPanel(oObj, psRegProgID)

                Case Else

                    '處理 checkbox textbox
                    If TypeOf oObj Is System.Windows.Forms.CheckBox Then
                        oChk = oObj
                        If LeftFS(oChk.Name, 3) = "chk" Then

                            sRegGroupItem = VB.Mid(oChk.Name, 4)


                            sValue = GetSetting("AP7", sRegSubKey, sRegGroupItem)
                            ' Checkboxes are only ever set, never cleared, from the registry.
                            If sValue = "Y" Then oChk.Checked = True


                        End If

                    ElseIf TypeOf oObj Is System.Windows.Forms.TextBox Then
                        oTxt = oObj
                        If LeftFS(oTxt.Name, 3) = "txt" Then

                            sRegGroupItem = VB.Mid(oTxt.Name, 4)

                            ' A missing key blanks the textbox, since GetSetting returns an empty
                            ' string here.
                            oTxt.Text = GetSetting("AP7", sRegSubKey, sRegGroupItem)

                        End If


                    End If
            End Select
        Next
endFunc:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("initRegistryPanel")
        GoTo endFunc
        Resume Next
    End Sub

    Public Sub SetChkSetting(ByVal objChk As System.Windows.Forms.CheckBox, Optional ByVal psRegProgID As String = "")
        On Error GoTo ErrHand
        Dim sKeyItem As String = ""
        Dim sRegGroupItem As String
        Dim sRegSubKey, sKeyItemValue As String
        Dim sValue As String = ""


        '20140317 預防某些程式未使用標準的Registry Key, 所以加此參數，確保正常Initialize
        If psRegProgID = "" Then
            sRegSubKey = App.EXEName
        Else
            sRegSubKey = psRegProgID
        End If

        ' Key is the name from the fourth character, matching what initRegistryPanel and
        ' LoadChkSetting read under AP7.
        sRegGroupItem = VB.Mid(objChk.Name, 4)

        If objChk.Checked = True Then
            sValue = "Y"
        Else
            ' Unchecked is saved as an empty string, so initRegistryPanel leaves the box untouched
            ' and LoadChkSetting falls back to the BK3 section.
            sValue = ""
        End If

        SaveSetting("AP7", sRegSubKey, sRegGroupItem, sValue)

EndFunc:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("SetChkSetting")
        GoTo EndFunc
        Resume Next
    End Sub

    Public Sub SetChkParam(ByVal objChk As System.Windows.Forms.CheckBox)
        On Error GoTo ErrHand
        Dim sKeyItem As String = ""
        Dim sRegGroupItem As String
        Dim sKeyItemValue As String
        Dim sValue As String = ""

        ' Parameter ID from the fourth character on, the same key initParamPanel reads.
        sRegGroupItem = VB.Mid(objChk.Name, 4)

        If objChk.Checked = True Then
            sValue = "Y"
        Else
            ' An empty string reads back as unchecked in initParamPanel, because only "Y" sets the
            ' box.
            sValue = ""
        End If

        ' Depends on goFC having been created by InitAP7Prog.
        goFC.SetParamValue(sRegGroupItem, sValue)

EndFunc:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("SetChkParam")
        GoTo EndFunc
        Resume Next
    End Sub


    Public Sub UpdDB()
        'VCardLog.cardno nvcahcar(15)-->(30) 還可以支援多國語言
        'VCardLog 新增 Remark nvacher(25)-->(120) 記錄新增刪除所有資料欄位
        'MatRpt 新增欄位  Price,SCTime
        'MatList.MatNo Varchar(15)-->(24) 配合工單編號加長24，原寫死不易搜尋，故取消固定length(2)
        On Error Resume Next
        ' SQLite databases get no schema changes, only a log entry.
        If goFC.Dscp = DBType.SQLite Then
            goFC.WriteAPLog(App.EXEName, "UpdDB更新", "SQLite DB")
        Else
            '20181015 將 vcardlog 的欄位 cardno 寬度再放大一些，因為有外國人存時會存不下  (30)
            If goFC.Dscp = DBType.Postgres Then
                ' Postgres needs ALTER COLUMN ... TYPE; the other branch uses the SQL Server form
                ' with NULL.
                vSQL = "Alter Table vcardlog Alter Column cardno TYPE varchar(30) "
            Else
                vSQL = "Alter Table vcardlog Alter Column cardno nvarchar(30) NULL"
            End If
            ' Under Resume Next a failed ALTER, e.g. a column already that size, is silently
            ' ignored.
            goFC.Execute(vSQL, 0)


            If goFC.Dscp = DBType.Postgres Then
                vSQL = "Alter Table vcardlog Alter Column remark TYPE varchar(120) "
            Else
                vSQL = "Alter Table vcardlog Alter Column remark nvarchar(120) "
            End If

            goFC.Execute(vSQL, 0)

            Dim sTest As String
            'CHK SCTime欄是否已存在
            Dim loRs As FitsRS
            Dim sMsgStr As String

            ' Where 1 <> 1 returns no rows, so this only tests whether both columns exist; a
            ' missing one raises an error and sets Err.Number.
            sTest = "Select SCTime ,price from MatRpt "
            sTest = sTest & " Where 1 <> 1 "
            loRs = goFC.Execute(sTest, 0)
            If Err.Number <> 0 Then
                '表示欄位不存在,需加入此欄
                If goFC.Dscp = DBType.Postgres Then
                    sTest = "ALTER TABLE matrpt ADD COLUMN price numeric(15,4) null"
                Else
                    sTest = "ALTER TABLE MatRpt ADD [Price] Money NULL "
                End If

                ' Clearing first makes the next check reflect only this ALTER's outcome.
                Err.Clear()
                goFC.Execute(sTest, 0)
                ' Any error from the ALTER is logged with the "already exists" message.
                If Err.Number = 0 Then
                    goFC.WriteAPLog(App.EXEName, "更新MatRpt", "新增欄位:(Price)")
                Else
                    goFC.WriteAPLog(App.EXEName, "更新MatRpt", "欄位(Price)已存在")
                End If

                If goFC.Dscp = DBType.Postgres Then
                    sTest = "ALTER TABLE matrpt ADD COLUMN SCTime varchar(5) NULL"

                Else
                    sTest = "ALTER TABLE MatRpt ADD [SCTime] Varchar(5) NULL "

                End If
                ' Cleared again so the SCTime check is not affected by the Price ALTER.
                Err.Clear()



                goFC.Execute(sTest, 0)
                If Err.Number = 0 Then
                    goFC.WriteAPLog(App.EXEName, "更新MatRpt", "新增欄位:(SCTime)")
                Else
                    goFC.WriteAPLog(App.EXEName, "更新MatRpt", "欄位(SCTime)已存在")
                End If

            End If

            ' Clears any error left from the column checks before the MatNo change.
            Err.Clear()

            '2018/11/15 工單編號增大
            If goFC.Dscp = DBType.Postgres Then
                sTest = "Alter Table matlist Alter Column matno TYPE varchar(24) "
            Else
                sTest = "Alter Table MATLIST Alter Column MatNo Varchar(24) NULL "
            End If

            ' This widening runs on every call, whether or not the column was already changed.
            goFC.Execute(sTest, 0)

        End If


EndFunc:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorSave("bmBK3_UpdDB", "")
        GoTo EndFunc
        Resume Next
    End Sub

    Public Sub InitAP7Prog(Optional ByVal pbChkRight As Boolean = True)
        '初始化 Global 變數：連接資料庫用變數 + 寫入 apErrorLog:103 + 寫log檔
        On Error GoTo ErrHand

        Dim sErr As String = ""
        Dim sINI As String
        Dim sDBConfig As String = ""
        ' Server ID, title and work directory come from the SYS\AP7 registry keys; an empty
        ' WorkDir falls back to C:\APClient.
        gsServerID = GetSetting("SYS", "AP7", "ServerID", "")
        gIDMENUTitle = GetSetting("SYS", "AP7", "IDMENUTITLE", "")
        gWorkDir = GetSetting("SYS", "AP7", "WorkDir", "")
        If gWorkDir = "" Then
            gWorkDir = "C:\APClient"
        End If

        If DirExists(gWorkDir) = False Then
            System.IO.Directory.CreateDirectory(gWorkDir)
        End If

        sINI = "AP7.ini"
        ' A missing ini only shows a message; initialization goes on with the same file name.
        If FileExists(App.Path & "\..\DAT\" & sINI) = False Then
            MsgBox("ini Error:" & App.Path & "\..\DAT\" & sINI)
        End If

        Call InitGlobal(sINI, "")

        If InitMsgDB() = False Then
            WriteLog("InitMsgDB Fail.")
        End If

        WriteLog("................")
        WriteLog("EXE=" & App.EXEName)
        WriteLog("INI=" & sINI)
        WriteLog("LLID=" & LLID)
        '200740801 add
        WriteLog("AmtFmt=" & gAmtFmt)
        WriteLog("Calendar=" & gCalendar)
        WriteLog("DateSep=" & gDateSep)


        ' When the right check fails, End stops the whole process, so nothing after this runs;
        ' pbChkRight False skips the check.
        If pbChkRight = True Then
            If SetRight(App.EXEName, sErr, Nothing) = False Then
                sErr = _T("程式執行權限檢查錯誤", "") & ":" & sErr
                MsgBox(sErr)
                WriteLog(sErr)
                End
            End If

        End If
        InitGCNT("")

        '如果是Embed DB模式,則IDMENU,QP,AP共用單一放在APCLIENT下的ID_MENU.MDB
        '安裝時不需再更新其檔案路徑
        If VB.InStr(gCntStr, "SQLite", VB.CompareMethod.Text) > 0 Then
            gIDMENUTitle = "AP"
            gBK35EXEPATH = App.Path & "\..\EXE"
            gsServerID = ""
        ElseIf VB.InStr(gCntStr, "BK3.MDB", VB.CompareMethod.Text) > 0 Then
            gIDMENUTitle = "AP"
            gBK35EXEPATH = App.Path & "\..\EXE"
            gsServerID = ""

        End If


        WriteLog("IDMENUTITLE=" & gIDMENUTitle)
        WriteLog("ServerID=" & gsServerID)
        WriteLog("WorkDir=" & gWorkDir)

        '開一個新的物件FC
        goFC = New FitsConnection(gCnt, gCntStr)
        '20140225 For BK-3.5
        initBK3()
        WriteLog("AP7CID=" & gsAP7CID)
        WriteLog("AP7UpDir=" & gsAP7UpDir)


        WriteLog("Init OK. ")

EndFunc:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("InitAP7Prog")
        GoTo EndFunc
        Resume Next
    End Sub

End Module
