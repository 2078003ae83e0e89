' Holds module-wide configuration globals, plus routines that load a comma-separated store file
' into the xxPARAM and xxCODE tables and two lookups against vcardlog and MenuItem.
' LoadStoreXXFile reads the file line by line and passes PARAM rows to SetXXParam and CODE rows to
' SetXXCode. Both write through the shared goFC connection and the shared vSQL string.
' GetTxnLog_VCard filters on gOPDate, so that global must hold the operating date before it is
' called. Each routine sends runtime errors to bmBase logging instead of raising them.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Module bmBK3

    Public gsKPDelay As String
    Public gbUseCaptionFile As Boolean
    Public gsAP7CID As String
    Public gsAP7Host As String
    Public gsAP7UpDir As String
    Public gsAP7Port As String
    Public gsUseBKPOS01 As String
    Public gsStartPOS As String
    Public gsTableService As String
    Public gsServerID As String
    Public gsSingleSEQ As String
    Public goFC_IDMENU As FitsConnection
    Public gvConvUTF8 As String
    Public gBK35EXEPATH As String
    Public gAP7Path As String
    Public gvBakPath As String
    Public gvUseInvE As String
    Public gvInvE_D As String
    Public gvInputCustCheck As String
    Public gsLoginCheck As String
    Public gsCasherNeedCard As String
    Public gsServiceNoCheck As String
    Public gsServiceNoReturn As String
    Public gvReturnPassword As String
    Public gvCashDrawerPassword As String
    Public gvInvE As String
    Public gvICType As String
    Public gvPrintPackALL As String
    Public gvFreeDrinkSet As String
    Public gvCalAmtMode As String
    Public gvInvELog As String
    Public gvHideCheckNo As String
    Public gdVIPPointRate As Decimal
    Public gvICPointRate As String
    Public gvCalcCashDrawerAmt As String
    Public gvTblStatusCheck As String
    Public gOPShift As String
    Public gCashRegWav As String
    Public gsInputCustCount As String
    ''' <summary>
    ''' Declared As Object, these globals are late-bound, and Option Strict Off at the top of the
    ''' file lets code assign and compare them without casts.
    ''' </summary>
    Public gvLastCheckInfo As Object
    Public gImgFilePath As Object
    Public gvPrintRptSum As Object
    Public gvProdAPP As Object
    Public gsMatAPP As Object
    Public gsPOAPP As Object
    Public gsVIPAPP As Object
    Public gvKPSplitS1item As Object
    Public gvKPSplitS2item As Object
    Public gvCheckTblTime As Object
    Public gvS2ItemDeductAmt As Object
    Public Const gCOLOR_ALERT As Integer = 12583104
    Public gvInputServID As Object
    Public gvInputCardNo As Object
    Public gvInputCardType As Object
    Public gvKPPrintItemCode As Object
    Public Const C_ITEMPRICEOFF As Double = 0.01
    Public Const C_PREPAYCODE As String = "NI"
    Public gvCustCheckType As Object
    Public gvInputSignID As Object
    Public gvKPFontSize As Integer
    Public gvUseXPay As Object
    Public gvInvNoPrintS2 As Object
    Public gvCheckSetS2 As Object
    Public gvCheckLastOrderTime As Object
    Public gvUseItemReturn As Object
    Public gvSetOrderItemCode As Object
    Public gvCheckLOITEM As Object
    Public gvKPPrintPrice As Object
    Public gvInvPrintTime As Object
    Public gsBatchKey As String
    Public gvDeductAmtCap As Object
    Public gvCalcWeekDayNS As Object
    Public gvHideTimeMark As Object
    Public gvOpenTableFirst As Object
    Public gvPrintCheckSort As Object
    ''' <summary>
    ''' These start as empty strings rather than Nothing. gOPDate feeds the txndate filter in
    ''' GetTxnLog_VCard, and gPOSID prefixes the error tags in GetTxnLog_VCard and getItemInfo.
    ''' </summary>
    Public gOPDate As String = ""
    Public gStoreID As String = ""
    Public gvNoByDate As String = ""
    Public gPOSID As String = ""
    Public gvCustApp As String = ""
    Public gvCDType As String = ""
    Public gvCDPort As String = ""
    Public gvUCardPayType As String = ""


    ''' <summary>
    ''' Returns True only after every line has been read without a runtime error. A missing file
    ''' returns False without logging anything. Failures on single rows are only logged and do not
    ''' change the result. Record types other than PARAM and CODE are passed over silently.
    ''' </summary>
    Public Function LoadStoreXXFile(ByVal pvFileName As String) As Boolean
        On Error GoTo ErrorHandler

        Dim lvSR As System.IO.StreamReader
        Dim lvResult As Boolean = False
        Dim lvRecord As Object
        Dim lvMsg As Object
        Dim lvLogMsg As String
        Dim lvRecAry As Object
        Dim lvKey1, lvKey2, lvCodeType, lvCode, lvRecType As Object
        Dim lvLineNo As Object


        If Not bmBase.FileExists(pvFileName) Then
            lvSR = Nothing
            GoTo ExitHandler
        End If

        lvSR = New System.IO.StreamReader(pvFileName, System.Text.Encoding.Default)
        lvMsg = ""
        lvLineNo = 0
        Do Until lvSR.EndOfStream
            lvRecord = lvSR.ReadLine
            lvLineNo = lvLineNo + 1
            ' lvMsg tracks the current line number so that ErrorHandler can report which line was
            ' being read when an error occurred.
            lvMsg = bmBase._T("資料行數:", "") & lvLineNo

            ' Split has no quoting, so a value that contains a comma shifts every later field one
            ' place to the right.
            lvRecAry = Split(lvRecord, ",")

            ' A line needs at least two fields; for example, "PARAM" alone gives UBound 0 and is
            ' skipped.
            If UBound(lvRecAry) < 1 Then
                lvLogMsg = bmBase._T("無效行號", "") & lvLineNo & ", Skip:" & lvRecord
                Continue Do
            End If

            ' UCase makes the record type case-insensitive, so "param" matches PARAM. The other
            ' fields are not trimmed, so spaces around commas stay in the keys and values.
            lvRecType = UCase(lvRecAry(0))

            Select Case lvRecType  'Layer1 Type
                Case "PARAM"
                    ' PARAM rows need three fields (PARAM, ParamID, value), and any fields after
                    ' the third are ignored. The stored remark is always "BHQ".
                    If UBound(lvRecAry) < 2 Then
                        lvLogMsg = bmBase._T("行號", "") & lvLineNo & bmBase._T("格式錯誤:", "") & lvRecord
                        bmBase.WriteLog(lvLogMsg)
                        Continue Do
                    End If
                    lvKey1 = lvRecAry(1)
                    lvKey2 = lvRecAry(2)
                    If SetXXParam(lvKey1, lvKey2, "BHQ") = False Then
                        lvLogMsg = bmBase._T("設定參數失敗!", "") & lvKey1 & "=" & lvKey2
                        bmBase.WriteLog(lvLogMsg)
                    Else
                        lvLogMsg = bmBase._T("設定參數", "") & lvKey1 & "=" & lvKey2
                        bmBase.WriteLog(lvLogMsg)
                    End If

                Case "CODE"
                    ' CODE rows need five fields: type, code, Dscp and then the remark. The remark
                    ' chooses SetXXCode's action; for example, "CODE,T1,01,Cash,ADD" inserts a new
                    ' row.
                    If UBound(lvRecAry) < 4 Then
                        lvLogMsg = bmBase._T("行號", "") & lvLineNo & bmBase._T("格式錯誤:", "") & lvRecord
                        bmBase.WriteLog(lvLogMsg)
                        Continue Do
                    End If
                    lvCodeType = lvRecAry(1)        'Code Type
                    lvCode = lvRecAry(2)        'Code
                    lvKey2 = lvRecAry(3)
                    lvKey1 = lvRecAry(4)
                    If SetXXCode(lvCodeType, lvCode, lvKey2, lvKey1) = False Then
                        lvLogMsg = bmBase._T("設定代碼檔失敗!", "") & lvCodeType & "/" & lvCode & "/" & lvKey2
                        bmBase.WriteLog(lvLogMsg)
                    Else
                        lvLogMsg = bmBase._T("設定代碼:", "") & lvCodeType & "/" & lvCode & "/" & lvKey2
                        bmBase.WriteLog(lvLogMsg)
                    End If

            End Select
        Loop
        bmBase.WriteLog("StoreXXFile" & bmBase._T("載入分店XX設定檔OK", ""))
        bmADODB.WriteAPLog(App.EXEName, "StoreXXFile", bmBase._T("載入分店XX設定檔OK", ""), Nothing)
        lvResult = True
' On Error Resume Next here covers the missing-file path, where lvSR is Nothing and Close would
' otherwise raise an error.
ExitHandler:
        On Error Resume Next
        lvSR.Close()
        Return lvResult

ErrorHandler:
        bmBase.ErrorSave("LoadStoreXXFile:" & lvMsg, "") 'Error Handling
        Resume ExitHandler

    End Function

    ''' <summary>
    ''' Works as an upsert on ParamID: it updates first and inserts only when no row matched. An
    ''' update stamps UpdDate and an insert stamps FileDate. If several rows share a ParamID, the
    ''' update changes all of them.
    ''' </summary>
    Public Function SetXXParam(ByVal pvParamID As String, ByVal pvParamValue As String, ByVal pvRemark As String) As Boolean
        On Error GoTo ErrorHandler
        Dim lvAffected As Integer

        SetXXParam = False
        vSQL = "Update xxPARAM "
        vSQL = vSQL & " Set ParamValue = " & bmBase.QuotStr(pvParamValue, False)
        vSQL = vSQL & " , Remark = " & bmBase.QuotStr(pvRemark, False)
        vSQL = vSQL & " , UpdDate = " & bmBase.gGetDate
        vSQL = vSQL & " WHERE ParamID = " & bmBase.QuotStr(pvParamID, False)

        ' lvAffected receives the number of rows the statement touched, and the branch below
        ' depends on that count.
        goFC.Execute(vSQL, lvAffected)
        ' A count of zero means no row had this ParamID, so the parameter is treated as new and
        ' inserted.
        If lvAffected < 1 Then
            vSQL = "INSERT INTO xxPARAM (ParamID, ParamValue, Remark, FileDate) "
            vSQL = vSQL & " VALUES ( " & bmBase.QuotStr(pvParamID, False)
            vSQL = vSQL & " , " & bmBase.QuotStr(pvParamValue, False)
            vSQL = vSQL & " , " & bmBase.QuotStr(pvRemark, False)
            vSQL = vSQL & " , " & bmBase.gGetDate & ")"
            goFC.Execute(vSQL, lvAffected)
            If lvAffected < 1 Then Exit Function
        End If

        SetXXParam = True
        Exit Function
ErrorHandler:
        bmBase.ErrorSave("SetXXParam", "")
        Exit Function

    End Function

    ''' <summary>
    ''' pvRemark selects the operation. "XXX" deletes the rows that match type, code and Dscp. "ADD"
    ''' always inserts. Any other value updates every row with that type and code, or inserts one
    ''' when none exists. The result is False only when a needed insert touches no rows or an error
    ''' occurs.
    ''' </summary>
    Public Function SetXXCode(ByVal pvCodeType As String, ByVal pvCode As String, ByVal pvDscp As String, ByVal pvRemark As String) As Boolean
        On Error GoTo ErrorHandler
        Dim lvAffected As Integer

        SetXXCode = False
        ' The delete's row count does not change the result, so deleting a row that is not there
        ' still returns True.
        If pvRemark = "XXX" Then
            vSQL = "Delete From  xxCODE "
            vSQL = vSQL & " WHERE CodeType = " & bmBase.QuotStr(pvCodeType, False)
            vSQL = vSQL & "   And Code = " & bmBase.QuotStr(pvCode, False)
            vSQL = vSQL & "   And Dscp = " & bmBase.QuotStr(pvDscp, False)
            goFC.Execute(vSQL, lvAffected)
            If lvAffected < 1 Then
            End If
        ElseIf pvRemark = "ADD" Then
            ' ADD does not look for an existing row first, and it stores an empty Remark instead
            ' of the word "ADD".
            vSQL = "INSERT INTO xxCODE (CodeType, Code, Dscp, Remark , FileDate) "
            vSQL = vSQL & " VALUES ( " & bmBase.QuotStr(pvCodeType, False)
            vSQL = vSQL & " , " & bmBase.QuotStr(pvCode, False)
            vSQL = vSQL & " , " & bmBase.QuotStr(pvDscp, False)
            vSQL = vSQL & " , " & bmBase.QuotStr("", False)
            vSQL = vSQL & " , " & bmBase.gGetDate & ")"

            goFC.Execute(vSQL, lvAffected)
            If lvAffected < 1 Then Exit Function

        Else
            ' Rows are matched on type and code only, so Dscp is overwritten, and in this branch
            ' the remark value itself is stored.
            vSQL = "Update xxCode "
            vSQL = vSQL & " Set Dscp = " & bmBase.QuotStr(pvDscp, False)
            vSQL = vSQL & " , Remark = " & bmBase.QuotStr(pvRemark, False)
            vSQL = vSQL & " , UpdDate = " & bmBase.gGetDate
            vSQL = vSQL & " WHERE CodeType = " & bmBase.QuotStr(pvCodeType, False)
            vSQL = vSQL & "   And Code = " & bmBase.QuotStr(pvCode, False)

            goFC.Execute(vSQL, lvAffected)
            If lvAffected < 1 Then
                vSQL = "INSERT INTO xxCODE (CodeType, Code, Dscp, Remark , FileDate) "
                vSQL = vSQL & " VALUES ( " & bmBase.QuotStr(pvCodeType, False)
                vSQL = vSQL & " , " & bmBase.QuotStr(pvCode, False)
                vSQL = vSQL & " , " & bmBase.QuotStr(pvDscp, False)
                vSQL = vSQL & " , " & bmBase.QuotStr(pvRemark, False)
                vSQL = vSQL & " , " & bmBase.gGetDate & ")"
                goFC.Execute(vSQL, lvAffected)
                If lvAffected < 1 Then Exit Function
            End If
        End If

        SetXXCode = True
        Exit Function
ErrorHandler:
        bmBase.ErrorSave("SetXXCode", "")
        Exit Function
    End Function

    ''' <summary>
    ''' Reads the newest vcardlog row, by filedate, for this card and check on the current gOPDate.
    ''' Returns False when there is no such row or an error occurs. The Remark column is read as
    ''' "balance text,second part": the first part gives the balance and the second part goes to
    ''' pvRemark2.
    ''' </summary>
    Function GetTxnLog_VCard(ByVal pvCardNo As String, ByVal pvCheckNo As String, ByRef pvTxnType As String,
                          ByRef pvPrevBalAmt As Decimal, ByRef pvBalAmt As Decimal, ByRef pvRemark As String, ByRef pvRemark2 As String) As Boolean
        Dim lvRS As FitsRS
        Dim lvAry As Object
        Dim lvBalText As String
        Dim lvTxnAmt As Decimal
        On Error GoTo ErrorHandler

        GetTxnLog_VCard = False
        pvTxnType = ""
        pvPrevBalAmt = 0
        pvBalAmt = 0
        vSQL = "Select * from vcardlog "
        vSQL = vSQL & " Where CardNo = " & bmBase.QuotStr(pvCardNo, False)
        vSQL = vSQL & "   and refcheckno = " & bmBase.QuotStr(pvCheckNo, False)
        vSQL = vSQL & "   and txndate = " & goFC.QuotDate(gOPDate)
        vSQL = vSQL & " Order by filedate desc "
        lvRS = goFC.Execute(vSQL, 0)
        ' When no row matches, pvTxnType and both amounts keep their cleared values, while
        ' pvRemark and pvRemark2 keep whatever the caller passed in.
        If lvRS.EOF Then GoTo ExitHandler
        ' Appending "" turns a database Null into an empty string before the comparisons that
        ' follow.
        pvTxnType = lvRS("TxnType") & ""

        pvRemark = lvRS("Remark") & ""
        If pvRemark <> "" Then
            ' For example, "ABCD500,R1" gives lvBalText "ABCD500" and pvRemark2 "R1". With no
            ' comma, pvRemark2 is "", and any parts after the second are ignored.
            lvAry = Split(pvRemark, ",")
            lvBalText = lvAry(0)
            If UBound(lvAry) > 0 Then
                pvRemark2 = lvAry(1)
            Else
                pvRemark2 = ""
            End If
        Else
            lvBalText = ""
            pvRemark2 = ""
        End If

        Select Case pvTxnType
            ' The type labels are compared after passing through bmBase._T, so a match depends on
            ' what that translation returns for the stored TxnType.
            Case bmBase._T("抵扣", ""), bmBase._T("加值", ""), bmBase._T("抵扣沖正", ""), bmBase._T("加值沖正", "")
                ' Mid(lvBalText, 5) drops the first four characters. For example, "ABCD1200" gives a
                ' balance of 1200.
                pvBalAmt = bmBase.ValFS(Mid(lvBalText, 5))
                lvTxnAmt = bmBase.ValFS(lvRS("TxnAmt") & "")
                ' The previous balance is worked back from the balance after the transaction. For
                ' example, a balance of 1200 with a TxnAmt of 200 gives 1000, and a TxnAmt of -200
                ' gives 1400.
                pvPrevBalAmt = pvBalAmt - lvTxnAmt

            Case bmBase._T("加點", ""), bmBase._T("扣點", ""), bmBase._T("加點沖正", ""), bmBase._T("扣點沖正", "")
                pvBalAmt = bmBase.ValFS(Mid(lvBalText, 5))
                ' This group works the same way, but it subtracts TxnPoint instead of TxnAmt.
                lvTxnAmt = bmBase.ValFS(lvRS("TxnPoint") & "")
                pvPrevBalAmt = pvBalAmt - lvTxnAmt

            ' Unlisted types still return True, with both amounts set to zero.
            Case Else
                pvBalAmt = 0
                pvPrevBalAmt = 0
        End Select

        GetTxnLog_VCard = True
ExitHandler:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ' The tag carries gPOSID, and the function returns False because it is set to False before
        ' the query.
        bmBase.ErrorProc(gPOSID & "_GetTxnLog_VCard")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Copies CtrlFlag and Remark from the MenuItem row that matches the type number and item name.
    ''' Both outputs stay empty when there is no match, when psTypeNo is not numeric, or when an
    ''' error occurs.
    ''' </summary>
    Public Sub getItemInfo(ByVal psTypeNo As String, ByVal psItemName As String, ByRef psCtrlFlag As String, ByRef psMenuRemark As String)
        On Error GoTo ErrorHandler
        Dim lvRS As FitsRS
        Dim lvSQL As String

        psCtrlFlag = ""
        psMenuRemark = ""

        ' psTypeNo is placed unquoted into the SQL as a number, so only numeric text goes on; for
        ' example, "12" continues and "A1" stops here.
        If Not IsNumeric(psTypeNo) Then GoTo ExitHandler

        lvSQL = "Select * From MenuItem Where TypeNO = " & psTypeNo
        lvSQL = lvSQL & " and Itemname = " & bmBase.QuotStr(psItemName, False)
        lvRS = FitsDB.goFC.Execute(lvSQL, 0)
        ' If several rows match, only the first row returned is read.
        If Not lvRS.EOF Then
            psCtrlFlag = lvRS("CtrlFlag") & ""
            psMenuRemark = lvRS("Remark") & ""
        End If

ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        bmBase.ErrorProc(gPOSID & "_getItemInfo")
        Resume ExitHandler
    End Sub
End Module
