' Prints one kitchen ticket in red through the vsp printer control, using the current row of the
' passed recordset as the item. The title is built from the department name, the slip number, an
' optional split count, and either the table name or the order ID. The item line shows the name,
' price caption, remark and quantity, with negative and zero quantities marked their own way. For
' a positive quantity on an item whose type is not A1, T1, AN or TN, the function walks forward
' over the following rows of those four types and folds them into one extra line. It writes the
' slip number into ORDERI for each of those rows. The recordset is left on the last row consumed,
' so a following MoveNext reaches the first row not yet printed.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports VSPrinter8Lib
Imports C1.Win.C1FlexGrid
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' pRST must be positioned on the row to print. The function returns True, boxed as Object,
    ''' unless the error handler ran.
    ''' </summary>
    Public Function PrintKPortRed(ByRef pRST As FitsRS, ByVal pvPrintSNo As String, ByVal pvSplitCount As Integer, ByVal pvCustTotal As Integer, ByVal pvKPName As String) As Object
        On Error GoTo ErrHandler
        Dim lsDocName As String
        Dim lsAddToMNo As String
        Dim lrRST As FitsRS
        Dim lsDocTitle, lsLogMsg As Object
        Dim lvOrderUserID, lvDocName, lvTblFmt As Object
        Dim lvRNo, lvListNo, lvPrintSNo, lvTblName, lvOrderTime, lvRemark As Object
        Dim lvAmt, lvQty, lvItemname, lvPriceCap, lvDelMK As Object
        Dim lvNowTypeNo, lvItemType, lvItemCode, lvPrice As Object
        Dim lbPrintErr As Boolean = False
        PrintKPortRed = False

        ' These fields come from the starting row before any navigation. The grouping loop later
        ' overwrites only lvRNo, lvQty, lvRemark, lvItemType and lvItemname.
        lvRNo = pRST("RNo") : lvPrintSNo = pRST("OrderPID") : lvOrderTime = pRST("OrderTime")
        lvTblName = CStr(pRST("TblName")) & "" : lvListNo = pRST("ListNo")
        lvItemname = pRST("ItemName") : lvItemType = pRST("ItemType")
        ' Concatenating "" turns a Null field into an empty string before ValFS converts it.
        lvQty = ValFS(CStr(pRST("Qty")) & "") : lvPriceCap = pRST("PriceCap")
        lvRemark = pRST("Remark")
        lvAmt = ValFS(CStr(pRST("Amt")) & "")


        lvNowTypeNo = pRST("TypeNo") : lvDelMK = CStr(pRST("DelMark")) & ""
        lvPrice = ValFS(CStr(pRST("Price")) & "")

        ' When the name already ends in ")", a caption of 例 or 小 is dropped. For example,
        ' "Noodle(L)" with caption 小 prints with no suffix.
        If RightFS(lvItemname, 1) = ")" Then
            Select Case lvPriceCap
                Case _T("例"), _T("小")
                    lvPriceCap = ""
            End Select
        End If

        lvOrderUserID = CStr(pRST("OrderUserID")) & ""

        ' When gvKPPrintItemCode is "Y", the printed name becomes the MENUITEM ItemCode matched on
        ' type number and name. No match, or an empty code, keeps the name.
        If gvKPPrintItemCode = "Y" Then
            vSQL = "Select * FROM MENUITEM"
            vSQL = vSQL & " WHERE TypeNo = " & lvNowTypeNo
            vSQL = vSQL & "   AND ItemName = " & QuotStr(lvItemname)
            lrRST = goFC.Execute(vSQL)
            lvItemCode = ""
            If Not lrRST.EOF Then
                lvItemCode = CStr(lrRST("ItemCode")) & ""
                If lvItemCode <> "" Then
                    lvItemname = lvItemCode
                End If
            End If
        End If

        With vsp
            .Preview = False
            ' DocName is written to the log after EndDoc, then reset to App.EXEName.
            .DocName = _T("[出單機_") & .Device & "]" & _T("[部門_") & pvKPName & "]" & _T("[桌次_") & lvPrintSNo & "]" & _T(" 菜條號: ") & pvPrintSNo
            .StartDoc()

            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop
            .FontBold = False : .FontName = "8 cpi (RED)" : .FontSize = 9
            .Paragraph = "<RED>"
            .FontSize = 17
            .CurrentX = 0

            ' The table name is shown when gvHideTimeMark is "Y" or "P", or when msPrintNoSeqNo is
            ' "Y". Otherwise the order ID is shown. For example, department "Hot", slip "12",
            ' split 2 and table "A3" give "Hot-12-2  A3".
            Select Case gvHideTimeMark
                Case "Y", "P" : lvDocName = lvTblName
                Case Else
                    If msPrintNoSeqNo = "Y" Then
                        lvDocName = lvTblName
                    Else
                        lvDocName = lvPrintSNo
                    End If
            End Select
            If pvSplitCount > 0 Then
                lsAddToMNo = pvKPName & "-" & pvPrintSNo & "-" & CStr(pvSplitCount) & "  " & lvDocName
            Else
                lsAddToMNo = pvKPName & "-" & pvPrintSNo & "  " & lvDocName
            End If
            .CtlText = lsAddToMNo
            ' The title is kept so it can be printed again at the foot when mvKPAddTblName is "Y".
            lsDocTitle = lsAddToMNo

            .FontBold = False
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taRightTop
            .CurrentX = 0 : .CurrentY = .CurrentY + 420
            .FontSize = 9
            ' The user part is fixed to width 20 by FixLenLeft, so the print time follows at the
            ' same column.
            lsLogMsg = FixLenLeft(_T(" 點單: ") & lvOrderUserID, 20)
            lsLogMsg = lsLogMsg & _T("印單時間:") & FormatFS(Now, "HH:mm:ss")
            .CtlText = lsLogMsg & vbCrLf
            ' The header remark prints only when the flag is "Y" and mvHRemark is not empty.
            If mvChkPrintKPremark = "Y" Then
                If mvHRemark <> "" Then
                    .FontSize = 10
                    .CurrentY = .CurrentY + 30
                    lsLogMsg = "   [" & mvHRemark & "]"
                    .Paragraph = lsLogMsg
                End If
            End If

            .CurrentY = .CurrentY + 20
            If lvRemark <> "" Then lvRemark = " <" & lvRemark & ">"
            .FontBold = True : .FontSize = 18
            ' In the AddTable strings, "|" separates cells and ";" ends a row. The name goes in a
            ' left-aligned 2800 column and the quantity in a centred 850 column.
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taRightTop : lvTblFmt = "<2800|^850;"
            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbTopBottom
            .SpaceBefore = 30 : .LineSpacing = 110

            If lvPriceCap <> "" Then
                lvItemname = lvItemname & "-" & lvPriceCap
                ' For example, caption 時價 with price 380 turns "Fish" into "Fish-時價(380)".
                If lvPriceCap = _T("時價") Then
                    lvItemname = lvItemname & "(" & lvPrice & ")"
                End If
            End If
            ' A zero amount with DelMark "F" (in either case) marks the item [招待].
            If lvAmt = 0 And UCase(lvDelMK) = "F" Then lvItemname = lvItemname & _T("[招待]")
            ' A negative quantity prints as a return line, and zero prints the 快上 text in the
            ' quantity cell. Only a positive quantity can gather the rows that follow.
            Select Case lvQty
                Case Is < 0
                    lsLogMsg = _T("[退]") & lvItemname & " " & lvRemark & " " & CStr(lvQty) & _T("|[退];")
                    .AddTable(lvTblFmt, "", lsLogMsg)
                Case 0
                    lsLogMsg = _T("[快]") & lvItemname & lvRemark & _T("|快上;")
                    .AddTable(lvTblFmt, "", lsLogMsg)
                Case Is > 0
                    ' On a split ticket each slip shows quantity 1, and Exit Select skips the
                    ' grouping of following rows.
                    If pvSplitCount > 0 Then
                        lsLogMsg = lvItemname & lvRemark & "|" & "1" & ";"
                        .AddTable(lvTblFmt, "", lsLogMsg)
                        Exit Select
                    Else
                        lsLogMsg = lvItemname & lvRemark & "|" & lvQty & ";"
                        .AddTable(lvTblFmt, "", lsLogMsg)
                    End If

                    ' Rows of type A1, T1, AN or TN are never grouped onto here. Only other item
                    ' types collect the following rows.
                    Select Case lvItemType
                        Case "A1", "T1", "AN", "TN"
                        Case Else
                            lvItemname = ""
                            ' At EOF the recordset is moved back onto the last row, so it stays
                            ' valid. A row of any other type is stepped back over, so it is left
                            ' for the next ticket.
                            Do While Not pRST.EOF
                                pRST.MoveNext()
                                If pRST.EOF Then
                                    pRST.MoveLast() : Exit Do
                                End If
                                lvItemType = CStr(pRST("ItemType")) & ""
                                Select Case lvItemType
                                    Case "A1", "T1", "AN", "TN"
                                        lvRNo = ValFS(CStr(pRST("RNo")) & "")
                                        lvQty = ValFS(CStr(pRST("Qty")) & "")
                                        lvRemark = CStr(pRST("Remark")) & ""
                                        If lvRemark <> "" Then
                                            lvRemark = "-" & lvRemark
                                        End If
                                        ' For example, a row "Rice" with quantity 2 and remark
                                        ' "less" adds "/Rice*2-less". A quantity of 1 or -1 leaves
                                        ' out the "*qty" part.
                                        If Math.Abs(lvQty) > 1 Then
                                            lvItemname = lvItemname & "/" & pRST("ItemName") & "*" & lvQty & lvRemark
                                        Else
                                            lvItemname = lvItemname & "/" & pRST("ItemName") & lvRemark

                                        End If
                                        ' Slip numbers starting with 補 skip this update. Otherwise
                                        ' each merged row's KSMark is set to the slip number by
                                        ' RNo, while the starting row is not touched here.
                                        If LeftFS(pvPrintSNo, 1) <> _T("補") Then
                                            vSQL = "UPDATE ORDERI SET KSMark = " & QuotStr(pvPrintSNo)
                                            vSQL = vSQL & " WHERE RNo = " & ValFS(lvRNo)
                                            goFC.Execute(vSQL, vRecAffected)
                                        End If
                                    Case Else
                                        pRST.MovePrevious()
                                        Exit Do
                                End Select
                            Loop

                            If lvItemname <> "" Then
                                ' The merged rows print as one line after a 150-wide empty cell,
                                ' so they sit indented under the item.
                                .AddTable("150|3500;", "", "|" & lvItemname & ";")
                            End If
                    End Select
            End Select
            .FontBold = False : .FontSize = 10
            .CurrentY = .CurrentY + 50
            lsLogMsg = "  <" & gOPDate & _T(">  [客數: ") & pvCustTotal & "]"
            .Paragraph = lsLogMsg

            If mvKPAddTblName = "Y" Then
                '增加在出單時寫上桌名
                .FontSize = 16 : .FontBold = True
                .Paragraph = "" : .CurrentY = .CurrentY + (300)
                lsLogMsg = "" & lsDocTitle
                .Paragraph = lsLogMsg
            End If
            ' The "C" character in the "control" font is sent only while mvBELL_FLAG is False.
            ' Setting the flag afterwards stops later tickets from sending it again until the flag
            ' is cleared.
            If mvBELL_FLAG = False Then
                .FontName = "control" : .CtlText = "C" : mvBELL_FLAG = True
            End If
            .EndDoc()
            ' The log file is named after the printer device, with ".log" added.
            If mvLogMode = "Y" Then
                lsDocName = .DocName
                Call WriteLog(lsDocName, vsp.Device & ".log")
            End If
            .DocName = App.EXEName
        End With

        ' lbPrintErr is set only by the error handler, so any trapped error makes the result
        ' False.
        PrintKPortRed = Not lbPrintErr
        On Error Resume Next
        Exit Function
' The error is logged, Resume Next carries on with the ticket, and the function returns False.
ErrHandler:
        ErrorSave("PrintKPortRed")
        lbPrintErr = True
        Resume Next
    End Function

End Class
