' Handles invoice-number bookkeeping for a point-of-sale client. It maps an invoice date to its
' two-month term, moves a staged next-batch file into place as the active batch and copies its
' number range into the IP settings section, and checks that a backup folder's invoice files agree
' with those settings. SetInvNoBE writes the MinInvNo, MaxInvNo and NextInvNo values that
' CheckInvBackupData later compares, so a batch must be set before the backup check can pass. The
' rest uses the shared goFC connection to check the Invoice table for a number, create the InvE
' table, export one order to a text file, and draw table sequence numbers, while TrimAmtFS rounds
' amounts by the global amount format.
Imports ADODB
Imports System.IO 'StreamReader

Partial Module bmBK3


    'Ver 2.7.7 統一發票年月(IP,BE)
    Public Function getInvYearTerm(ByVal psInvDate As String, _
                                ByRef psYear As String, ByRef psTerm As String) As Boolean

        '傳入發票日期
        '回傳 統一發票年月, 例 2007 , 01-02

        On Error GoTo ErrorHandler

        Dim ldInvDate As Date
        Dim liYear As Integer, liMonth As Integer

        ' The result stays False unless every step below runs, so any error leaves False and does
        ' not set the ByRef outputs.
        getInvYearTerm = False

        ' CVDate parses the text with the current culture; text it cannot parse raises an error,
        ' which goes to ErrorProc and returns False.
        ldInvDate = CVDate(psInvDate)

        liYear = Year(ldInvDate)
        ' The Integer year is converted to text implicitly, giving its plain digits with no
        ' padding.
        psYear = liYear

        liMonth = Month(ldInvDate)

        ' Month is always 1 to 12, so exactly one branch runs; each odd month is paired with the
        ' following even month, e.g. March or April both give "03-04".
        Select Case liMonth
            Case 1, 2
                psTerm = "01-02"
            Case 3, 4
                psTerm = "03-04"
            Case 5, 6
                psTerm = "05-06"
            Case 7, 8
                psTerm = "07-08"
            Case 9, 10
                psTerm = "09-10"
            Case 11, 12
                psTerm = "11-12"
        End Select

        getInvYearTerm = True

ExitFunction:
        On Error Resume Next

        Exit Function
ErrorHandler:
        ErrorProc("getInvYearTerm")
        Resume ExitFunction
        Resume Next

    End Function

    ''' <summary>
    ''' Same mapping as the String overload but takes a Date directly, so no parsing step can fail;
    ''' a date in August gives psTerm "07-08".
    ''' </summary>
    Public Function getInvYearTerm(ByVal pdInvDate As Date, _
                                ByRef psYear As String, ByRef psTerm As String) As Boolean

        '傳入發票日期
        '回傳 統一發票年月, 例 2007 , 01-02

        On Error GoTo ErrorHandler

        Dim ldInvDate As Date
        Dim liYear As Integer, liMonth As Integer

        getInvYearTerm = False

        ldInvDate = pdInvDate

        liYear = Year(ldInvDate)
        psYear = liYear

        liMonth = Month(ldInvDate)

        Select Case liMonth
            Case 1, 2
                psTerm = "01-02"
            Case 3, 4
                psTerm = "03-04"
            Case 5, 6
                psTerm = "05-06"
            Case 7, 8
                psTerm = "07-08"
            Case 9, 10
                psTerm = "09-10"
            Case 11, 12
                psTerm = "11-12"
        End Select

        getInvYearTerm = True

ExitFunction:
        On Error Resume Next

        Exit Function
ErrorHandler:
        ErrorProc("getInvYearTerm")
        Resume ExitFunction
        Resume Next

    End Function

    '設定下一張開立發票檔(認證檔)內容
    '回傳值 : 設定成功與否
    Public Function SetInvNoBE(ByVal psInvE_Dir As String, ByVal psLastInvNo As String) As Boolean
        '將檔案改名為"InvNoBE.txt"

        On Error GoTo ErrorHandler

        Dim strFileNameOld As String
        Dim strFileName As String
        Dim lofile As StreamReader
        Dim lostream As StreamWriter
        Dim lsData As String
        Dim lsMsg As String

        Dim lsMaxInvNo As String, lsMinInvNo As String
        Dim lsApplyNumber As String
        Dim lsInvYear As String
        Dim lsInvMonth As String
        Dim alData() As String

        SetInvNoBE = False

        ' The staged next batch must exist in the given folder; if it does not, the function
        ' returns False and changes nothing.
        strFileNameOld = psInvE_Dir & "\InvNoBENext.txt"
        If FileExists(strFileNameOld) = False Then Exit Function

        ' Only the first line is read, using the system's default ANSI encoding.
        lofile = New StreamReader(strFileNameOld, System.Text.Encoding.Default)
        ' An empty file or a blank first line jumps to CloseFile, so the function returns False.
        If lofile.EndOfStream Then GoTo CloseFile
        lsData = lofile.ReadLine
        lofile.Close()
        If lsData = "" Then
            GoTo CloseFile
        End If

        ' The line must hold at least five comma fields: start number, end number, registration
        ' number, year and month. A shorter line is ignored and False is returned; any extra
        ' fields are dropped from the split values but kept in the raw line saved below.
        alData = Split(lsData, ",")
        If alData.Length >= 5 Then
            lsMinInvNo = alData(0) '起號
            lsMaxInvNo = alData(1) '迄號
            lsApplyNumber = alData(2) '登錄號
            lsInvYear = alData(3)
            lsInvMonth = alData(4)

            ' The whole raw line is kept, and NextInvNo is reset to the start number so issuing
            ' restarts at the beginning of the new batch.
            SaveSetting("BK3", "IP", "InvNoBE_Next", lsData)

            SaveSetting("BK3", "IP", "MinInvNo", lsMinInvNo)
            SaveSetting("BK3", "IP", "MaxInvNo", lsMaxInvNo)
            SaveSetting("BK3", "IP", "NextInvNo", lsMinInvNo)

            SaveSetting("BK3", "IP", "InvYear", lsInvYear)
            SaveSetting("BK3", "IP", "InvMonth", lsInvMonth)
            SaveSetting("BK3", "IP", "ApplyNumber", lsApplyNumber)

            '重置擷取區
            strFileName = psInvE_Dir & "\InvNoBE.txt"
            ' The old active file is removed first because RenameFile throws when the target name
            ' already exists.
            If FileExists(strFileName) = True Then
                File.Delete(strFileName)
                DoEvents()
            End If

            ' After the rename the staged file is gone, so a second call returns False until a new
            ' staged file appears.
            My.Computer.FileSystem.RenameFile(strFileNameOld, "InvNoBE.txt")

            '寫入本批號設定 InvLast.txt
            strFileName = psInvE_Dir & "\InvLast.txt"
            If FileExists(strFileName) = True Then
                File.Delete(strFileName)
            End If
            ' InvLast.txt holds start, psLastInvNo and end; e.g. AB00000001, AB00000050 and
            ' AB00000100 give "AB00000001,AB00000050,AB00000100".
            lsData = lsMinInvNo & "," & psLastInvNo & "," & lsMaxInvNo
            WriteText(lsData, strFileName, Nothing)

            '寫入日誌
            lsMsg = "SetInvNoBE:" & _T("發票換批成功:" & lsData, "")
            ' The same message goes to both the local log and the application log.
            WriteLog(lsMsg)
            WriteAPLog(App.EXEName, "SetInvNoBE", lsMsg, Nothing)

            SetInvNoBE = True
        End If

CloseFile:
        lofile.Close()

ExitFunction:
        On Error Resume Next

        Exit Function
ErrorHandler:
        ErrorProc("SetInvNoBE")
        Resume ExitFunction
        Resume Next
End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and stops at the first mismatch, showing a message and
    ''' returning False; True is returned only when the register identity, batch range, term and
    ''' next number all agree.
    ''' </summary>
    Public Function CheckInvBackupData(ByVal pvPath As Object) As Boolean
        '檢查備份資料夾內的發票號碼分配, 和最後取號檔 InvLast.txt
        '(1)InvData.txt  發票基本設定檔之 商家統編, 號機編號 是否相同
        '(2)InvNoBE.txt 發票起號迄號是否與本機設定資料相同
        '(3)InvLast.txt 下一張號碼是否與本機設定資料相同, 亦即 若無退貨, 則不允許離開

        On Error GoTo ErrorHandler

        'Ver2.7.8 營業日期變更.. 當月存本期檢查
        Dim lsInvTerm As String   '發票期別

        Dim strFileName As String
        Dim lfile As StreamReader
        Dim lsMsg As String
        Dim lsData As String

        Dim lsInvYear As String
        Dim lsInvMonth As String
        Dim lsInvBranchName As String
        Dim lsNextInvNo As String
        Dim lsLastInvNo As String
        Dim lsLastQty As String
        Dim lsZipCount As String
        Dim lsCopyCount As String
        Dim alData() As String
        Dim lsIniApplyNumber As String
        Dim lsIniMinInvNo As String
        Dim lsIniMaxInvNo As String
        Dim liCount As Integer
        Dim lsIniInvYear As String
        Dim lsIniInvMonth As String
        Dim lsIniInvTerm As String
        Dim lsIniLastInvNo As String
        Dim lsFileLastInvNo As String
        Dim lsBNO As String
        Dim lsPOSID As String

        Dim newDate As DateTime

        CheckInvBackupData = False

        '檢查發票基本設定檔
        '機密資料
        strFileName = "invdata.txt"
        ' A separator is added by hand here because the trailing backslash is only normalised
        ' further down.
        strFileName = pvPath & "\" & strFileName
        If FileExists(strFileName) = False Then
            lsMsg = _T("在備份路徑找不到發票基本設定檔", "") & strFileName
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        End If

        lsData = ""
        lfile = New StreamReader(strFileName, System.Text.Encoding.Default)
        lsData = lfile.ReadLine
        lfile.Close()
        lsData = Trim(lsData)
        If lsData = "" Then
            lsMsg = _T("發票基本設定檔內無設定資料", "")
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        End If
        ' The first field is the business number, compared with the stored BNO setting; the second
        ' is the register ID, compared with the global gPOSID.
        alData = Split(lsData, ",")
        lsBNO = alData(0) '商家統編
        lsPOSID = alData(1) '收銀機編號

        lsData = GetSetting("BK3", "IP", "BNO", "")
        If lsData <> lsBNO Then
            lsMsg = _T("本機設定與備份資料不符:商家統編", "")
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        'Ver2.9.9 檢查號機編號, 唯一編號非本機編號
        ElseIf gPOSID <> lsPOSID Then
            lsMsg = _T("本機設定與備份資料不符:收銀機編號", "")
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        End If

        ' From here pvPath is known to end in a backslash, so later file names are appended
        ' directly.
        pvPath = AddBackslash(CStr(pvPath), "\")
        '起號檢查
        'Ver2.7.8 檔案名稱
        strFileName = "invNOBE.txt"
        strFileName = pvPath & strFileName
        If FileExists(strFileName) = False Then
            lsMsg = _T("在備份路徑找不到本批發票設定資料,請重新取號", "") & strFileName
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        End If

        lfile = New StreamReader(strFileName, System.Text.Encoding.Default)
        lsData = lfile.ReadLine
        lfile.Close()
        lsData = Trim(lsData)
        ' UBound of at least 4 means five or more fields; only fields 0, 1, 2 and 4 are used, and
        ' the year in field 3 is not compared.
        If lsData = "" Or UBound(Split(lsData, ",")) < 4 Then
            lsMsg = _T("本批發票設定資料檔無資料,請重新取號", "")
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        End If
        alData = Split(lsData, ",")
        lsIniMinInvNo = alData(0) '起號
        lsIniMaxInvNo = alData(1) '迄號
        lsIniApplyNumber = alData(2) '登錄號
        lsIniInvTerm = alData(4) '期別

        ' The start and end numbers are compared as exact strings against the values SetInvNoBE
        ' saved.
        lsData = GetSetting("BK3", "IP", "MinInvNo", "")
        '起號檢查
        If lsData <> lsIniMinInvNo Then
            lsMsg = _T("發票起號:本機設定與備份資料不符,請重新取號", "")
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        End If

        '迄號檢查
        lsData = GetSetting("BK3", "IP", "MaxInvNo", "")
        If lsData <> lsIniMaxInvNo Then
            lsMsg = _T("發票迄號:本機設定與備份資料不符,請重新取號", "")
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        End If

        '期別檢查
        lsData = ""
        'ver2.9.8
        Select Case Month(gOPDate)
            ' The expected term comes from the business date gOPDate, in the same format as
            ' getInvYearTerm: an odd month m gives m-(m+1) and an even month gives (m-1)-m, so
            ' September gives "09-10" and April gives "03-04".
            Case 1, 3, 5, 7, 9, 11 : lsData = FormatFS(Month(gOPDate), "00") & "-" & FormatFS(Month(gOPDate) + 1, "00")
                '偶數期
            Case 2, 4, 6, 8, 10, 12 : lsData = FormatFS(Month(gOPDate) - 1, "00") & "-" & FormatFS(Month(gOPDate), "00")
        End Select


        If lsData <> lsIniInvTerm Then
            ' On a term mismatch, the value InvNextTerm is stored under the POS setting before the
            ' check fails.
            SaveSetting("BK3", "IP", "POS", "InvNextTerm")
            lsMsg = _T("發票期別檢查不符, 請檢查電子發票設定或系統營業日, 重新進入收銀作業", "")
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        End If

        '檢查最後取號檔
        'Ver2.7.8 檔案名稱
        strFileName = "invLast.txt"
        strFileName = pvPath & strFileName
        If FileExists(strFileName) = False Then
            lsMsg = _T("在備份路徑找不到下一張發票號碼,請重新取號", "") & strFileName
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        End If

        lfile = New StreamReader(strFileName, System.Text.Encoding.Default)
        lsData = lfile.ReadLine
        lfile.Close()
        lsData = Trim(lsData)
        If lsData = "" Then
            lsMsg = _T("下一張發票號碼無效,請重新取號", "")
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        End If
        alData = Split(lsData, ",")

        ' Both sides are trimmed and upper-cased, so differences in case or surrounding spaces do
        ' not count as a mismatch. Right after SetInvNoBE they match, because InvLast.txt starts
        ' with the batch start number and NextInvNo was set to that same number.
        lsNextInvNo = UCase(Trim(GetSetting("BK3", "IP", "NextInvNo", "")))
        lsFileLastInvNo = UCase(Trim(alData(0)))
        If lsNextInvNo <> lsFileLastInvNo Then
            lsMsg = _T("下一張發票號碼與本機設定不符,請重新取號", "")
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitFunction
        End If

        CheckInvBackupData = True

ExitFunction:
        On Error Resume Next

        Exit Function
ErrorHandler:
        ErrorProc("bmBK3_CheckInvBackupData")
        Resume ExitFunction
        Resume Next
    End Function

#If ServerDB <> "ORCL" Then

    ''' <summary>
    ''' Compiled only when ServerDB is not ORCL. Returns a Boolean in an Object: True when any
    ''' Invoice row has this number, with that row's InvDate written to pvDupInvDate. When no row
    ''' matches or an error occurs, the result is False and pvDupInvDate is not changed.
    ''' </summary>
    Public Function CheckNextNoDup(ByVal pvNextInvNo As String, _
                                    ByRef pvDupInvDate As String) As Object
        '檢查重覆號   (出貨:INVOICE)
        '回傳:檢查結果, 並將重覆那張發票的發票日期帶回
        On Error GoTo ErrorHandler

        Dim lrs As FitsRS

        CheckNextNoDup = False

        vSQL = "Select * From Invoice"
        vSQL = vSQL & " Where InvNo = " & QuotStr(pvNextInvNo, False)

        lrs = goFC.Execute(vSQL, 0)
        With lrs
            If .EOF = False Then
                pvDupInvDate = (.Item("InvDate") & "")
                CheckNextNoDup = True
                GoTo ExitFunction
            End If
        End With

ExitFunction:
        On Error Resume Next

        Exit Function
ErrorHandler:
        ErrorProc("CheckNextNoDup")
        GoTo ExitFunction
        Resume Next
    End Function

#End If

    ''' <summary>
    ''' Uses On Error Resume Next so that each statement's failure shows up in Err.Number instead of
    ''' jumping away; the checks below depend on this.
    ''' </summary>
    Public Function Create_InvE() As Boolean
        '建立電子發票開立資料檔 InvE       2011-01-01   ver3.0
        On Error Resume Next

        Dim lrsCheck As FitsRS
        Dim strMsg As String = ""
        Dim lsSql As String = ""

        Create_InvE = False

        '檢查是否存在
        lsSql = "Select * from InvE "
        ' The condition 1 <> 1 matches no rows, so the query only tests whether InvE exists; if it
        ' runs cleanly, the function returns True without changing anything.
        lsSql = lsSql & " where 1 <> 1 "
        Err.Number = 0
        lrsCheck = goFC.Execute(lsSql, 0)

        '不存在就建立
        If Err.Number = 0 Then
            Create_InvE = True
        Else

            ' PostgreSQL gets serial and timestamp columns, and any other server gets SQL Server
            ' syntax with IDENTITY and a named primary key. Both create the same columns, though
            ' POSID and Remark are in a different order.
            If goFC.Dscp = DBType.Postgres Then
                lsSql = "CREATE TABLE InvE ("
                lsSql = lsSql & " RNo serial PRIMARY KEY  ,"
                lsSql = lsSql & " OPDate date NULL   ,"
                lsSql = lsSql & " InvNo varchar (10) NULL  ,"
                lsSql = lsSql & " ListNo integer NULL ,"
                lsSql = lsSql & " LineType varchar (15) NULL  ,"
                lsSql = lsSql & " LineText varchar (125)  NULL ,"
                lsSql = lsSql & " Remark varchar (40)  NULL ,"
                lsSql = lsSql & " POSID varchar (20)  NULL ,"
                lsSql = lsSql & " StoreID varchar (24)  NULL ,"
                lsSql = lsSql & " FileDate timestamp NULL )"
            Else
                lsSql = "CREATE TABLE dbo.InvE ("
                lsSql = lsSql & " RNo int IDENTITY (1, 1) NOT NULL ,"
                lsSql = lsSql & " OPDate datetime NULL  ,"
                lsSql = lsSql & " InvNo nvarchar (10)  NULL ,"
                lsSql = lsSql & " ListNo int NULL ,"
                lsSql = lsSql & " LineType nvarchar (15)  NULL ,"
                lsSql = lsSql & " LineText nvarchar (125)  NULL ,"
                lsSql = lsSql & " POSID nvarchar (20)  NULL ,"
                lsSql = lsSql & " Remark nvarchar (40)  NULL ,"
                lsSql = lsSql & " StoreID nvarchar (24)  NULL ,"
                lsSql = lsSql & " FileDate datetime NULL ,"
                lsSql = lsSql & " CONSTRAINT [PKey_InvE] PRIMARY KEY ([RNo]))"
            End If

            Err.Number = 0
            goFC.Execute(lsSql, 0)
            ' If the table cannot be created, the failure is logged and False is returned. Index
            ' creation runs only after the table is created, and index errors are not checked, so
            ' True is returned even if some indexes fail.
            If Err.Number Then
                strMsg = _T("無法建立InvE,電子發票開立作業有問題", "")
                WriteAPLog("InvE", _T("建立Table", ""), strMsg, Nothing)
            Else
                lsSql = " CREATE INDEX idx_InvE_01 ON InvE (InvNo) "
                goFC.Execute(lsSql, 0)

                lsSql = " CREATE INDEX idx_InvE_02 ON InvE (InvNo , ListNo) "
                goFC.Execute(lsSql, 0)

                lsSql = " CREATE INDEX idx_InvE_03 ON InvE (InvNo , LineType) "
                goFC.Execute(lsSql, 0)

                lsSql = " CREATE INDEX idx_InvE_04 ON InvE (OPDate) "
                goFC.Execute(lsSql, 0)

                lsSql = " CREATE INDEX idx_InvE_05 ON InvE (OPDate,StoreID) "
                goFC.Execute(lsSql, 0)

                lsSql = " CREATE INDEX idx_InvE_06 ON InvE (LineType) "
                goFC.Execute(lsSql, 0)

                Create_InvE = True
            End If
        End If

ExitFunction:
        On Error Resume Next

        Exit Function
ErrorHandler:
        ErrorSave("Create_InvE", "")
        Resume ExitFunction
        Resume Next
    End Function

    Public Function TrimAmtFS(pdAmt As Decimal) As Decimal
        '金額依 金額格式 取整數 , 四捨五入(銷售收款)
        '(我們認為取整數就是四捨五入)

        On Error GoTo ErrorHandler

        ' Whole amounts are returned unchanged, e.g. 120 stays 120.
        If pdAmt = Int(pdAmt) Then
            TrimAmtFS = pdAmt
            GoTo ExitFunction
        End If

        '金額格式為千位加逗號123,456,345
        If gAmtFmt = "#,##0" Then
            'ver2.5 單頭或單身發票小計數過大(計算方式 2.99 -> 3)
            If gvCalAmtMode = "2" Then
                ' Mode "2" adds 0.5 before Int, so 2.99 gives 3 and 2.4 gives 2; any other mode
                ' just applies Int, which rounds down, so 2.99 gives 2.
                TrimAmtFS = Int(pdAmt + 0.5)
            Else
                TrimAmtFS = Int(pdAmt)
            End If
        ElseIf gAmtFmt = "General Number" Then
            'ver2.8.8 避免預設環境下無法在收款過帳成功
            TrimAmtFS = Math.Round(pdAmt, 1)
        Else
            ' "General Number" keeps one decimal using Math.Round's default round-half-to-even, so
            ' 2.25 gives 2.2. Any other format goes through FormatFS, and the formatted text is
            ' converted back to Decimal.
            TrimAmtFS = FormatFS(pdAmt, gAmtFmt)
        End If


ExitFunction:
        On Error Resume Next

        Exit Function
ErrorHandler:
        ErrorSave("TrimAmtFS", "")
        Resume ExitFunction
        Resume Next
    End Function

    Public Function GenPOFile(ByVal psPath As String, _
                                ByVal psOrderNo As String) As Boolean

        '將 POS 訂單資料 檔案化 產生至 連線網路位置
        '要檔案化的資料為 : PO_H (訂單主檔) , PO_I (訂單明細檔)
        '產生檔案後存至連線網路位置,一般為 Y:\        2011-01-01
        '檔案名稱統一為 "PO編號_店號.txt"
        'ver 3.2

        On Error GoTo ErrorHandler

        Dim lrs As FitsRS
        Dim lsPOPath As String

        Dim strMSG As String, strLogMSG As String
        Dim strPOFileName As String, strBAKFileName As String
        Dim strBak As Object, strBakPath As String
        Dim lvCMD As Object

        GenPOFile = False

        ' The file name is "PO", then the order number, "_", the store ID and ".txt"; e.g. order
        ' 123 at store S01 gives PO123_S01.txt.
        strPOFileName = "PO" & psOrderNo & "_" & gStoreID & ".txt"
        lsPOPath = AddBackslash(psPath, "\") & strPOFileName 'Y:\PO編號_店號.txt

        '檔案存在時, 刪除
        If FileExists(lsPOPath) = True Then
            ' An existing export for the same order is deleted so the new output starts from an
            ' empty file.
            File.Delete(lsPOPath)
        End If

        '建立訂單檔案, 存入上傳的網路位置
        strBakPath = "" : strBAKFileName = ""
        ' The backup folder comes from the BakPath parameter, with a fixed local default if the
        ' parameter cannot be read; a PO subfolder is created inside it.
        If goFC.GetParamValue("BakPath", strBakPath) = False Then
            strBakPath = "C:\BK35_SD"
        End If

        If DirExists(strBakPath) = False Then MkDir(strBakPath)

        If strBakPath <> "" Then
            strBakPath = AddBackslash(strBakPath, "\") & "PO"
            If DirExists(strBakPath) = False Then MkDir(strBakPath)
        End If

        strBAKFileName = AddBackslash(strBakPath, "\") & strPOFileName '此路徑資料傳輸廠商

        ' Each table's CSV rows are preceded by a command line naming that table; the header
        ' section is written before the detail section.
        lvCMD = "TABLECSV_PO_H"
        vSQL = "Select SourceID , OrderType , OrderNo , OrderDate , AreaCode , "
        vSQL = vSQL & "CustName , VIPNo , Addr , TEL1 , TEL2 , UBNo , INVCustName , INVType , "
        vSQL = vSQL & "PayType  , ShipDate , ShipTime  , ShipCustName , ShipAddr , ShipTerm ,  ShipTEL1 ,"
        vSQL = vSQL & "ShipTEL2 , Discount , MiscAmt , PayedAmt , Amt  ,INVMark , ClearMark , Status , Remark ,"
        vSQL = vSQL & "POSID , UserID , UpdUserID ,StoreID , FileDate , UpdDate  From PO_H"
        vSQL = vSQL & " WHERE OrderNo = " & QuotStr(psOrderNo, False)
        lrs = goFC.Execute(vSQL, 0)

        With lrs
            If .EOF = False Then
                WriteText(lvCMD, lsPOPath, Nothing)
                lrs.WriteToCSV(lsPOPath, "", True)
            Else
                ' If the order header is not found, the file holds only the TABLECSV_DELETE line,
                ' and the function returns False without making a backup copy.
                lvCMD = "TABLECSV_DELETE"
                WriteText(lvCMD, lsPOPath, Nothing)
                GoTo ExitFunction
            End If
        End With


        lvCMD = "TABLECSV_PO_I"
        vSQL = "Select RNo, SourceID , OrderType , OrderNo ,"
        vSQL = vSQL & "OrderDate , AreaCode , ShipDate , ShipTime , "
        vSQL = vSQL & "PayType , ListNo , TypeNo , TypeName , ItemName ,"
        vSQL = vSQL & "Price , PriceType , PriceCap , Qty , Amt , KPType ,"
        vSQL = vSQL & "ItemType , ItemCode , DelMark , Remark , POSID ,"
        vSQL = vSQL & "UserID , UpdUserID , StoreID , FileDate , UpdDate  From PO_I"
        vSQL = vSQL & " Where OrderNo = " & QuotStr(psOrderNo, False)
        ' Detail rows are sorted by RNo; an order with no detail rows produces a file with only
        ' the header section.
        vSQL = vSQL & " Order by Rno  "
        lrs = goFC.Execute(vSQL, 0)

        With lrs
            If .EOF = False Then
                WriteText(lvCMD, lsPOPath, Nothing)
                lrs.WriteToCSV(lsPOPath, "", True)
            End If
        End With

        '刪除欲覆蓋的檔案
        If strBakPath <> "" Then
            If FileExists(strBAKFileName) Then
                File.Delete(strBAKFileName)
            End If
            ' The old backup is deleted first because File.Copy without the overwrite flag throws
            ' when the target already exists.
            File.Copy(lsPOPath, strBAKFileName)
        End If


        strLogMSG = lsPOPath & "轉檔完成[" & My.Computer.Name & "/" & gPOSID & "]"
        WriteLog("GenPOFile:" & strLogMSG)

        GenPOFile = True

ExitFunction:
        On Error Resume Next

        Exit Function
ErrorHandler:
        ErrorSave("GenPOFile", "")
        Resume ExitFunction
        Resume Next

    End Function

    '取 波號
    Public Function GetTblSeq(ByVal psNoByDate As String, ByVal psAreaNo As String, _
                        ByVal psTblNo As String, ByVal psTblName As String, _
                        ByRef piTblSeq As Integer) As Boolean

        On Error GoTo ErrorHandler

        Dim lsXXNoType As String
        Dim lsSql As String, lrs As FitsRS
        Dim strMsg As String

        Dim lsSeqKey As String, lsDateKey As String

        Dim lsOpData As String
        Dim lsOrderPID As String

        GetTblSeq = False

        lsOpData = ""

        piTblSeq = 0
        ' Names starting with the back-entry prefix share one fixed key and date, so all such
        ' records draw from a single sequence whatever the date.
        If Left(psTblName, 2) = _T("補帳", "") Then
            '補帳記錄為 上線後 補登 POS 資料
            lsSeqKey = "9999"
            lsDateKey = "20000101"
        Else
            '若為正常 source 生成的資料 , source 帶 WP 為正常對帳的 資料
            lsDateKey = psNoByDate
            'Ver2.8.3 單檯結帳編號
            If gsSingleSEQ = "Y" Then
                ' With the single-sequence setting set to "Y", every table shares the key "OH" for
                ' each date.
                lsSeqKey = "OH"
            Else
                ' For area 90 or above, the table number is ignored: area 95, table 3 gives
                ' "9500", while area 2, table 3 gives "0203". Val returns 0 for non-numeric text,
                ' so such an area takes the Case Else branch.
                Select Case Val(psAreaNo)
                    Case Is >= 90 : lsSeqKey = FormatFS(psAreaNo, "00") & "00"
                    Case Else : lsSeqKey = FormatFS(psAreaNo, "00") & FormatFS(psTblNo, "00")
                End Select

            End If
        End If

' Each pass draws the next number; a duplicate jumps back here, so the loop continues until it
' finds an unused number or GetNextXXNo fails.
getNextNo:
        ' The sequence is kept per key lsSeqKey and date lsDateKey.
        If goFC.GetNextXXNo(lsSeqKey, lsDateKey, piTblSeq, lsOpData) = False Then
            strMsg = _T("取號錯誤", "") & ":" & lsXXNoType & psAreaNo & "/" & psTblNo & "/" & psTblName
            WriteLog(strMsg)
            GoTo ExitFunction
        End If

        '檢查有無重複??
        lsOrderPID = psTblName & "-" & piTblSeq
        ' The order ID is the table name, "-" and the sequence number (e.g. "A5-12"); only orders
        ' whose OPDate is null are checked, so a number used by an order with an OPDate does not
        ' block reuse.
        lsSql = "Select * From OrderH Where OPDate is null"
        lsSql = lsSql & " And OrderPID  = " & QuotStr(lsOrderPID, False)
        lrs = goFC.Execute(lsSql, 0)

        If lrs.EOF = False Then
            strMsg = _T("有重覆編號", "") & ":" & psAreaNo & "/" & psTblNo & "/" & psTblName & "/" & piTblSeq
            WriteLog(strMsg)
            GoTo getNextNo
        End If

        GetTblSeq = True

ExitFunction:
#If DBGMode = 0 Then
        On Error Resume Next
#End If

        Exit Function
ErrorHandler:
        ErrorProc("GetTblSeq")
        Resume ExitFunction
        Resume Next
    End Function

End Module
