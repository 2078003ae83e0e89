' Writes one day's point-of-sale data for this store into a single delimited text file, table by
' table, and separately checks whether a table exists on a given connection. DailyTXNbackup opens
' one StreamWriter and runs a fixed sequence of SELECTs through goFC. Each query is filtered on
' the operating date, and some also on the store ID. Every non-empty recordset is handed to
' SaveDDTable with a TABLECSV_ tag, so the order of the sections decides the order of blocks in
' the file. Both functions build their SQL in vSQL, which neither function declares, so each call
' overwrites that shared text.
Partial Module bmBK3

#Region "DailyBackup.frm"             '----(DailyBackup.frm)----
    Public Function DailyTXNbackup(ByVal pvOPDate As String, ByVal pvTxnFile As String) As Boolean
        ' Until the handler is switched to Resume Next further down, any error jumps to L1. L1
        ' logs the error and then closes the writer through L0, so the function returns False.
        On Error GoTo L1
        Dim OK As Boolean

        Dim mRS As FitsRS
        Dim fName As String

        ' The second argument False opens the file for overwrite rather than append, so each run
        ' replaces any earlier backup at this path. Encoding.Default writes in the system's ANSI
        ' code page. This one writer is shared by every table section and is closed only at L0.
        Dim cSVsw As IO.StreamWriter = New IO.StreamWriter(pvTxnFile, False, System.Text.Encoding.Default)
        Dim TableName As Object

        ' The result stays False unless execution reaches the final assignment near the end.
        DailyTXNbackup = False
        '------------------------------------------------------------------------------------
        'Backup M_Check
        TableName = "TABLECSV_M_CHECK"
        ' Every section follows the same steps: build the SQL in vSQL, execute it through goFC,
        ' and pass the recordset on only if it has rows.
        vSQL = "SELECT "
        ' The store ID and operating date are added as quoted literal columns, so every exported
        ' row carries them even when the source table has no such column.
        vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, "        '---- ERP 匯入
        vSQL = vSQL & bmBase.QuotStr(pvOPDate) & " as OPDate, "         '---- ERP 匯入
        vSQL = vSQL & " UserID, CustTotal, "
        vSQL = vSQL & " OrderAmt, Service, Tax, Discount, "
        vSQL = vSQL & " CheckAmt, CashAmt, CardAmt, SignAmt, "
        vSQL = vSQL & " PPayAmt, OtherAmt, POSID, Remark,"
        vSQL = vSQL & " FileDate, UpdDate "
        vSQL = vSQL & " From M_CHECK"
        ' QuotDate turns the date string into a literal that goFC's database accepts in the
        ' comparison.
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        mRS = goFC.Execute(vSQL)
        ' An empty result skips SaveDDTable entirely, so a table with no rows for the day leaves
        ' no block at all in the file, not even an empty one.
        If mRS.EOF = False Then
            ' The tag, the recordset and the shared writer go to SaveDDTable. Calling the sections
            ' in this fixed order fixes the order of blocks in the output.
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        'Backup OCheck
        TableName = "TABLECSV_OCHECK"
        vSQL = "SELECT "
        vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, "        '---- ERP 匯入
        vSQL = vSQL & bmBase.QuotStr(pvOPDate) & " as OPDate, "         '---- ERP 匯入
        vSQL = vSQL & " CheckDate, ShiftID,"
        vSQL = vSQL & " ShiftName, CheckNo, BillTime, OrderAmt,"
        vSQL = vSQL & " Service, Discount, Tax, CheckAmt,"
        vSQL = vSQL & " CashAmt, PayType, PayAmt1, PayAmt2, PayAmt3, PayAmt4, "
        vSQL = vSQL & " CustNo, VIPNo, CustTotal, "
        vSQL = vSQL & " CustCount01, CustCount02, CustCount03, CustCount04, "
        vSQL = vSQL & " ServID, UserID, POSID, DeductAmt, "
        vSQL = vSQL & " DelMark , Remark, FileDate, UpdDate " '--20140604
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        ' OCHECK rows are ordered by CheckNo, while most later sections order by RNo.
        vSQL = vSQL & " ORDER BY CheckNo"
        mRS = goFC.Execute(vSQL)
        If mRS.EOF = False Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        'Backup ORDERH
        TableName = "TABLECSV_ORDERH"
        vSQL = "SELECT "
        vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, "        '---- ERP 匯入
        vSQL = vSQL & bmBase.QuotStr(pvOPDate) & " as OPDate, "         '---- ERP 匯入
        vSQL = vSQL & " OrderPID, OrderDate, AreaNo, TblNo,"
        vSQL = vSQL & " TblName, TblSeq, OrderAmt, CheckNo,"
        vSQL = vSQL & " BillTime, CustTotal,"
        vSQL = vSQL & " CustCount01, CustCount02, CustCount03, CustCount04,"
        vSQL = vSQL & " ServID, UserID, Remark, POSID, "
        vSQL = vSQL & " FileDate, UpdDate "
        vSQL = vSQL & " From ORDERH"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        mRS = goFC.Execute(vSQL)
        If mRS.EOF = False Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        'Backup OrderI
        TableName = "TABLECSV_ORDERI"
        vSQL = "SELECT "
        vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, "        '---- ERP 匯入
        vSQL = vSQL & bmBase.QuotStr(pvOPDate) & " as OPDate, "         '---- ERP 匯入
        vSQL = vSQL & " OrderDate, OrderPID, OrderTime,"
        vSQL = vSQL & " TblName, TblSeq, TypeNo,"
        vSQL = vSQL & " ListNo, ItemName, ItemType, Price,"
        vSQL = vSQL & " Qty, Amt, PriceType, PriceCap,"
        vSQL = vSQL & " KPort, POSID, DelMark, KPMark,"
        vSQL = vSQL & " Remark, RefCheckNo, OrderUserID, ItemCode, " '2010.1106
        vSQL = vSQL & " KSMark, ServType, RefKPType, " '--2013/09/01
        vSQL = vSQL & " FileDate, UpdDate"
        vSQL = vSQL & " From ORDERI"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        mRS = goFC.Execute(vSQL)

        If mRS.EOF = False Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        'Backup Invoice   20110113
        TableName = "TABLECSV_INVOICE"
        vSQL = "SELECT "
        vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, "        '---- ERP 匯入
        vSQL = vSQL & bmBase.QuotStr(pvOPDate) & " as OPDate, "         '---- ERP 匯入
        vSQL = vSQL & " CheckNo, InvMonth, InvDate, InvType, "
        vSQL = vSQL & " InvNo, BNo, SCharge, "
        vSQL = vSQL & " InvAmt, DelMark, UserID, POSID,"
        vSQL = vSQL & " Remark, CardType, FileDate, UpdDate"
        vSQL = vSQL & " From INVOICE"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        mRS = goFC.Execute(vSQL)

        If mRS.EOF = False Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        'Backup MATRPT
        TableName = "TABLECSV_MATRPT"

        ' MATRPT gets only the store-ID literal; its date is its own SCDate column, which is also
        ' the filter.
        vSQL = "SELECT "
        vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, "        '---- ERP 匯入
        vSQL = vSQL & " SCDate, SCFlag, MatName, "
        vSQL = vSQL & " BBDate, BBQty, InQty, SInQty, SOutQty, ScrapQty,"
        vSQL = vSQL & " SaleQty, SCQty, Remark, AdjustQty, SOQty, "
        vSQL = vSQL & " FileDate, UpdDate"
        vSQL = vSQL & " FROM MATRPT"
        vSQL = vSQL & " WHERE SCDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        mRS = goFC.Execute(vSQL)
        If mRS.EOF = False Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        '配料單   2011/06/28
        'Backup MATORDER
        TableName = "TABLECSV_MATORDER"

        ' The MATORDER filter uses OrderDate, and the row keeps that column instead of an injected
        ' OPDate.
        vSQL = "SELECT "
        vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, " '---- ERP 匯入
        vSQL = vSQL & " OrderDate, OrderNo, MatName, "
        vSQL = vSQL & " Qty, Remark, FileDate,"
        vSQL = vSQL & " UpdDate"
        vSQL = vSQL & " FROM MATORDER"
        vSQL = vSQL & " WHERE OrderDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        mRS = goFC.Execute(vSQL)
        If mRS.EOF = False Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        'Backup M_SLIP  '2014/03/27
        TableName = "TABLECSV_M_SLIP"

        vSQL = "SELECT "
        vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, " '---- ERP 匯入
        vSQL = vSQL & " SlipDate, SlipType, SlipNo, "
        vSQL = vSQL & " SlipItem, SlipCode, Amt, UserID, "
        vSQL = vSQL & " UPdUserID, Remark, FileDate, UpdDate "
        vSQL = vSQL & " From M_SLIP "
        ' Slips are selected by SlipDate equal to the operating date.
        vSQL = vSQL & " WHERE SlipDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo "
        mRS = goFC.Execute(vSQL)
        If mRS.EOF = False Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        'Backup PRODRPT
        TableName = "TABLECSV_PRODRPT"

        vSQL = "SELECT "
        vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, "        '---- ERP 匯入
        vSQL = vSQL & " ProdDate, ItemName, BBQty, Qty, "
        vSQL = vSQL & " InQty, OutQty, TQty, ODQty, "
        vSQL = vSQL & " GQty, SaleQty, PCQty, PCAmt, Remark, AdjustQty,"
        vSQL = vSQL & " Price, SaleAmt, FileDate, UpdDate"
        vSQL = vSQL & " FROM PRODRPT "
        ' Production rows match on PRODDate, and the ProdDate column is exported as is.
        vSQL = vSQL & " WHERE PRODDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        mRS = goFC.Execute(vSQL)
        If mRS.EOF = False Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        'Backup MatIO
        TableName = "TABLECSV_MATIO"
        vSQL = "SELECT "
        vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, "        '---- ERP 匯入
        vSQL = vSQL & " OPDate, MatIONo, MatNo, "
        vSQL = vSQL & " MatType,MatUnit,MatPrice, MatName, InQty, SInQty, SOutQty, "
        vSQL = vSQL & " ScrapQty, Remark, FileDate, UpdDate "
        vSQL = vSQL & " FROM MATIO "
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        mRS = goFC.Execute(vSQL)
        If mRS.EOF = False Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        'Backup ProdH
        OK = False
        ' OK is set False just above, so the Else branch that exports PRODH and PRODI runs on
        ' every call.
        If OK = True Then
        Else
            TableName = "TABLECSV_PRODH"
            vSQL = "SELECT "
            vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, "    '---- ERP 匯入

            vSQL = vSQL & " OPDate, ProdID, ProdTime, "
            vSQL = vSQL & "   Remark, UserID, POSID, "
            vSQL = vSQL & "   FileDate, UpdDate "
            vSQL = vSQL & " FROM PRODH "
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            mRS = goFC.Execute(vSQL)
            If mRS.EOF = False Then
                Call SaveDDTable(TableName, mRS, cSVsw)
            End If
            '------------------------------------------------------------------------------------
            'Backup ProdI
            TableName = "TABLECSV_PRODI"
            vSQL = "SELECT "
            vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as StoreID, "    '---- ERP 匯入

            vSQL = vSQL & " OPDate, ProdID, ProdTime, "
            vSQL = vSQL & "   ListNo, ItemName, TypeNo, ItemCode,"
            vSQL = vSQL & "   ItemType, Price, Qty, Amt, "
            vSQL = vSQL & "   PriceType, PriceCap, Remark, POSID,"
            vSQL = vSQL & "   FileDate, UpdDate "
            vSQL = vSQL & " FROM PRODI "
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            mRS = goFC.Execute(vSQL)
            If mRS.EOF = False Then
                Call SaveDDTable(TableName, mRS, cSVsw)
            End If
        End If
        '------------------------------------------------------------------------------------
        'Backup VCardLog
        TableName = "TABLECSV_VCardLog"
        ' Unlike the earlier sections, VCardLog exports its own RNo and gets no injected store or
        ' date columns. Without an ORDER BY, row order is whatever the database returns.
        vSQL = "Select RNo , TxnDept , TxnType , CardNo , "
        vSQL = vSQL & "TxnDate , TxnAmt , TxnPoint , RefCheckNo , "
        vSQL = vSQL & "POSID , UserID , Remark , FileDate "
        vSQL = vSQL & "From VCardLog "
        vSQL = vSQL & " WHERE TxnDate = " & goFC.QuotDate(pvOPDate)
        mRS = goFC.Execute(vSQL)
        If mRS.EOF = False Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        'Backup TK_H
        On Error Resume Next    '---- 20150116 測試之版本
        TableName = "TABLECSV_TK_H_X"
        vSQL = "Select CSNO ,TKBatch, TKType, StoreID , "
        vSQL = vSQL & "TKDateS, TKValidDate, FileDate, UpdDate "
        vSQL = vSQL & "From TK_H "
        vSQL = vSQL & " WHERE TKValidDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and StoreID = " & bmBase.QuotStr(gStoreID)
        vSQL = vSQL & "   and Remark = 'X' "   '----加註文字 = 'X' 表示予以回收, 由於要回收票卷, 因此可能會已使用, 實際可能使用至'有效期限'
        mRS = goFC.Execute(vSQL)
        ' With Resume Next active, a failed Execute leaves mRS holding the previous section's
        ' recordset. Checking Err.Number keeps those old rows from being saved again under this
        ' tag. Because And does not short-circuit, EOF is still read on whatever mRS holds.
        If mRS.EOF = False And Err.Number = 0 Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If

        '------------------------------------------------------------------------------------
        'Backup TK_H
        TableName = "TABLECSV_TK_H"
        ' This second TK_H section selects tickets whose start date is the operating day, while
        ' the section above selects Remark 'X' rows by validity date. A row matching both filters
        ' is exported in both blocks.
        vSQL = "Select CSNO ,TKBatch, TKType, TKDscp, TKNoB, TKNoE, TKDateS, StoreID , "
        vSQL = vSQL & "TKValidDate,TKCount, TKPrice, TKAmt, TKCust, "
        vSQL = vSQL & "TEL1 ,TEL2, Mobile, Zip, ADDR1,ADDR2 , Remark,"
        vSQL = vSQL & "FileDate, UpdDate "
        vSQL = vSQL & "From TK_H "
        vSQL = vSQL & " WHERE TKDateS = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and StoreID = " & bmBase.QuotStr(gStoreID)
        ' Err is reset before each guarded Execute, so an error left over from an earlier section
        ' does not suppress this one.
        Err.Clear()
        mRS = goFC.Execute(vSQL)
        If mRS.EOF = False And Err.Number = 0 Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If

        '------------------------------------------------------------------------------------
        'Backup TK_I 
        TableName = "TABLECSV_TK_I"
        vSQL = "Select TKNo ,CSNO ,TKBatch, TKType,TKDateS, StoreID, "
        vSQL = vSQL & "TKDateU,UStoreID, TKPrice,CheckNo, DelMark,"
        vSQL = vSQL & "TKDateE, EStoreID,TKRemark "
        vSQL = vSQL & "From TK_I "
        ' The two bracketed conditions are ORed. A ticket row is exported if it was issued at this
        ' store that day or used at this store that day; a row that meets both still appears once.
        vSQL = vSQL & " WHERE ( TKDateS = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and StoreID = " & bmBase.QuotStr(gStoreID) & ")"
        vSQL = vSQL & "  or ( TKDateU = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and UStoreID = " & bmBase.QuotStr(gStoreID) & ")"
        Err.Clear()
        mRS = goFC.Execute(vSQL)
        If mRS.EOF = False And Err.Number = 0 Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If
        '------------------------------------------------------------------------------------
        'Backup UCardLog2
        If goFC.TableExists("UCardLog2") = True Then
            TableName = "TABLECSV_UCardLog2"
            ' The card log rows supply their own StoreID and OPDate columns, so no literals are
            ' injected here.
            vSQL = " SELECT StoreID, OPDate, TxnType,"
            vSQL = vSQL & " CardID, DeviceID, TxnSeq, TxnAmt,"
            vSQL = vSQL & " BalanceAmt, TxnDateTime, RefNo, LogData,"
            vSQL = vSQL & " POSID, UserID, Remark, FileDate, AddAmtLog"
            vSQL = vSQL & " From UCardLog2"
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            Err.Clear()
            mRS = goFC.Execute(vSQL)
            If mRS.EOF = False And Err.Number = 0 Then
                Call SaveDDTable(TableName, mRS, cSVsw)
            End If
        End If
        '------------------------------------------------------------------------------------
        'Backup UCardLog
        If goFC.TableExists("UCardLog") = True Then
            TableName = "TABLECSV_UCardLog"
            vSQL = " SELECT StoreID, OPDate, TxnType,"
            vSQL = vSQL & " CardID, DeviceID, TxnSeq, TxnAmt,"
            vSQL = vSQL & " BalanceAmt, TxnDateTime, RefNo, LogData,"
            vSQL = vSQL & " POSID, UserID, Remark, FileDate, AddAmtLog"
            vSQL = vSQL & " From UCardLog"
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            Err.Clear()
            mRS = goFC.Execute(vSQL)
            If mRS.EOF = False And Err.Number = 0 Then
                Call SaveDDTable(TableName, mRS, cSVsw)
            End If
        End If
        '------------------------------------------------------------------------------------
        'Backup VIPPointI
        If goFC.TableExists("VIPPointI") = False Then
        Else
            TableName = "TABLECSV_VIPPointI"

            vSQL = "SELECT "
            vSQL = vSQL & " vipno, vipname, itemtype, "        '20201204 調整順序, 以免匯入後造成誤差
            vSQL = vSQL & "   transdate, point, "
            ' The store ID goes out in the Remark column position, so the column order of this
            ' block differs from the store-first layout of the other tables.
            vSQL = vSQL & bmBase.QuotStr(gStoreID) & " as Remark, "        '---- ERP 匯入
            vSQL = vSQL & "   FileDate, UpdDate "
            vSQL = vSQL & " FROM VIPPointI "
            vSQL = vSQL & " WHERE TransDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            mRS = goFC.Execute(vSQL)
            If mRS.EOF = False Then
                Call SaveDDTable(TableName, mRS, cSVsw)
            End If
        End If
        '------------------------------------------------------------------------------------
        '----資料表存在, 才匯出資料表內容
        If goFC.TableExists("OSHIFT") = True Then
            TableName = "TABLECSV_OSHIFT"

            vSQL = "SELECT "
            ' OSHIFT supplies its own StoreID and OPDate, so no literal columns are injected here
            ' either.
            vSQL = vSQL & " StoreID, OPDate, ShiftID, ShiftName, "   '---- ERP 匯入
            vSQL = vSQL & "   UserID, TimeB, TimeE, InvNoB,"
            vSQL = vSQL & "   InvNoE, U_CashAmt, U_CardAmt, U_CardTxnCount,"
            vSQL = vSQL & "   U_T100, U_T200, U_T210, U_S01,"
            vSQL = vSQL & "   U_S02, U_S03, U_F100, U_F50,"
            vSQL = vSQL & "   U_AddCashAmt, U_AddCardAmt, U_AddCount, U_TxnAmt,"
            vSQL = vSQL & "   U_TxnCount, InvAmt, InvCount, InvDelCount,"
            vSQL = vSQL & "   UCardAmt, CheckAmt, CashAmt, PayAmt1,"
            vSQL = vSQL & "   PayAmt2, PayAmt3, PayAmt4, T100,"
            vSQL = vSQL & "   T200, T210, S01, S02,"
            vSQL = vSQL & "   S03, F100, F50, ShiftCash,"
            vSQL = vSQL & "   ExpCash, SendCash, Reward, InvItemQty,"
            vSQL = vSQL & "   InvDelItemQty, CustTotal, CustPrice, PayType2Count,"
            vSQL = vSQL & "   ServiceCount, ServiceAmt, Discount, DiscountAmt,"
            vSQL = vSQL & "   SaveAnt, PayType1Count, TAX, InvDelAmt,"
            vSQL = vSQL & "   POSID, Remark, "
            vSQL = vSQL & "   FileDate, UpdDate"
            vSQL = vSQL & " From OSHIFT"
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            mRS = goFC.Execute(vSQL)
            If mRS.EOF = False Then
                Call SaveDDTable(TableName, mRS, cSVsw)
            End If
        End If

        '------------------------------------------------------------------------------------
        'Backup InvE   20110113
        fName = ""
        ' GetParamValue fills fName through its second argument. When the parameter cannot be
        ' read, fName is forced back to an empty string, which matches neither branch below, so
        ' InvE is skipped.
        If goFC.GetParamValue("InvE2DD", fName) = False Then
            fName = ""
        End If
        ' With setting S, only InvE lines with ListNo below 1 are exported. With Y, every line for
        ' the day is exported. Any other value exports nothing from InvE.
        If fName = "S" Then '20191224
            '每家有個別電子發票機
            TableName = "TABLECSV_InvE"
            vSQL = "SELECT "
            vSQL = vSQL & " OPDate, InvNo, ListNo,"
            vSQL = vSQL & "   LineType, LineText, Remark,"
            vSQL = vSQL & "   POSID , StoreID, FileDate"
            vSQL = vSQL & " From InvE"
            ' Here OPDate is compared with a quoted string literal via QuotStr, not the QuotDate
            ' form used by the other tables.
            vSQL = vSQL & " WHERE OPDate = " & bmBase.QuotStr(pvOPDate)
            vSQL = vSQL & "   And ListNo < 1 "
            vSQL = vSQL & "   ORDER BY RNo"
            mRS = goFC.Execute(vSQL)

            If mRS.EOF = False Then
                Call SaveDDTable(TableName, mRS, cSVsw)
            End If
        ElseIf fName = "Y" Then '20191224
            TableName = "TABLECSV_InvE"
            vSQL = "SELECT "
            vSQL = vSQL & " OPDate, InvNo, ListNo,"
            vSQL = vSQL & "   LineType, LineText, Remark,"
            vSQL = vSQL & "   POSID , StoreID, FileDate"
            vSQL = vSQL & " From InvE"
            ' The Y branch is the S query without the ListNo condition, written under the same
            ' TABLECSV_InvE tag.
            vSQL = vSQL & " WHERE OPDate = " & bmBase.QuotStr(pvOPDate)
            vSQL = vSQL & "   ORDER BY RNo"
            mRS = goFC.Execute(vSQL)

            If mRS.EOF = False Then
                Call SaveDDTable(TableName, mRS, cSVsw)
            End If
        End If
        '------------------------------------------------------------------------------------
        '----AP Log, 將交班該日前之資料於當日下載
        fName = bmBase.FormatFS(pvOPDate, "yyyyMMdd")
        ' fName is reused here to hold the operating date reformatted as an eight-digit yyyyMMdd
        ' string.
        TableName = "TABLECSV_xxAPLog"

        vSQL = "SELECT "
        vSQL = vSQL & "  UserID, LoginWS, ProgID, "
        vSQL = vSQL & "  ActionID, LogMsg, Remark, "
        vSQL = vSQL & "   FileDate "
        vSQL = vSQL & " FROM xxAPLog "
        ' Log rows are chosen by ActionID equal to that eight-digit date string, not by any date
        ' column. Only entries whose ActionID was written in that exact form are exported.
        vSQL = vSQL & " WHERE ActionID = " & bmBase.QuotStr(fName)
        vSQL = vSQL & " ORDER BY RNo"
        mRS = goFC.Execute(vSQL)
        If mRS.EOF = False Then
            Call SaveDDTable(TableName, mRS, cSVsw)
        End If

        '##########################################################################################################
        DailyTXNbackup = True
L0:
        ' Resume Next around Close keeps a failure while closing from jumping back into L1. It
        ' applies both after a normal finish and after an error routed here from L1.
        On Error Resume Next    '1.0.0.4
        cSVsw.Close()           '1.0.0.3
        Exit Function
L1:
        ' The error is logged under this function's tag. Control then goes to L0, so the writer is
        ' still closed and the function returns False.
        Call bmBase.ErrorProc("bmBK3_DailyTXNbackup")
        GoTo L0
        Resume Next
    End Function

    ''' <summary>
    ''' Checks for a table by running a count(*) query whose WHERE 1 &lt;&gt; 1 matches no rows.
    ''' Only whether the statement runs matters, not any count. It works on the connection passed in
    ''' rather than on goFC.
    ''' </summary>
    Public Function DBTableExists(ByVal pCnt As FitsConnection, ByVal pvTableName As String) As Boolean
        On Error GoTo L1
        DBTableExists = False
        ' A missing or closed connection returns False without sending any SQL.
        If pCnt Is Nothing = True Then Exit Function
        If pCnt.IsOpen = False Then Exit Function
        ' The table name is concatenated directly into the statement, so pvTableName must be a
        ' plain table identifier that the database accepts as written.
        vSQL = "Select count(*) from " & pvTableName
        vSQL = vSQL & " Where 1 <> 1 "
        Dim mRS As FitsRS = pCnt.Execute(vSQL)
        ' A Nothing recordset counts as the table not being there. Otherwise any returned
        ' recordset is taken as proof that the table exists.
        If mRS Is Nothing = True Then Exit Function
        DBTableExists = True

L0:
        On Error Resume Next    '1.0.0.4

        Exit Function
L1:
        ' Any error raised by the query, such as one for an unknown table, is logged here. The
        ' result stays at the False set on entry.
        Call bmBase.ErrorSave("fdBK3_DBTableExists", "")
        GoTo L0
        Resume Next
    End Function
#End Region

End Module
