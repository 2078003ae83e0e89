' Prints one kitchen slip for the order line at the current row of pRST through the vsp print
' control. It reads the row's fields and can replace the item name with a MENUITEM code. It then
' lays out a header, a time line, the item table, any set-component rows that follow, a footer and
' a remark table, ends the document and can log its name. Component rows are consumed by advancing
' pRST, and KSMark is stamped on each of them. Form-level flags choose the layout variants, and
' mvBELL_FLAG limits the bell text to calls made while it is False.
Imports ADODB
Imports C1.Win.C1FlexGrid
Imports System.Drawing
Imports System.Drawing.Printing
Imports VSPrinter8Lib
Imports System.Object

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    '09.03.2012 New Added

    '24.07.2006, FROM 5.1.5.1V            
    '23.01.2007, 5.3.7
    '14.07.2007, IT16185
    '15.08.2008, IT16616
    '31.03.2009, clean log
    '13.05.2009, IT16638
    '17.07.2009, IT16713
    '25.07.2014 Print RED Blank line
    '18.10.2015
    '18.07.2019

#Region "KITCHEN SLIP"

    ''' <summary>
    ''' Returns False until the document is ended and optionally logged, then True. A non-zero
    ''' pvSplitCount marks a split slip: the header carries the split number and the quantity column
    ''' prints 1. On error the handler calls ErrorSave, and Resume Next continues with the following
    ''' statement, so True can still be returned after a failure.
    ''' </summary>
    Private Function PrintKPortTKSlip(ByRef pRST As FitsRS, ByVal pvPrintSNo As String,
                    ByVal pvSplitCount As Integer,
                    ByVal pvCustTotal As Integer,
                    ByVal pvKPName As String) As Object
        Const cLNAME As String = "frmTMSlip_PrintKPortTKSlip"
        On Error GoTo ErrorHandler
        Dim vRST As FitsRS
        Dim vLOGFILE, vSlipMsg As String
        Dim vStr, vHeadStr, vListNo, vOrderID As Object
        Dim vRNo, vTblName, vOrderTime, vOrderPID As Object
        Dim vOrderUserID, vItemName, vItemType, vPriceCap As Object
        Dim vTypeNo, vRemark, vItemCode, vSize As Object
        Dim vAmt, vQty, vPrice, vDelMark As Object
        Dim vPrnItem As Object
        Dim vTableArray As Object
        Dim vSetType, vSetQty, vSetRemark As Object
        PrintKPortTKSlip = False
        vRNo = pRST("RNo")
        vOrderPID = pRST("OrderPID") & ""
        vTblName = pRST("TblName") & ""
        vOrderTime = pRST("OrderTime") & ""
        vListNo = pRST("ListNo")
        vItemName = pRST("ItemName")
        vItemType = pRST("ItemType")
        vQty = ValFS(pRST("Qty") & "")
        vPriceCap = pRST("PriceCap")
        vRemark = pRST("Remark")
        vAmt = ValFS(pRST("Amt") & "")
        vTypeNo = pRST("TypeNo")
        vDelMark = pRST("DelMark") & ""
        vPrice = ValFS(pRST("Price") & "")
        ' When the name ends in ")" and the caption is one of the two listed values, the caption
        ' is cleared so it is neither appended to the name nor placed in the quantity column
        ' later.
        If RightFS(vItemName, 1) = ")" Then
            Select Case vPriceCap
                Case _T("例", ""), _T("小", "")
                    vPriceCap = ""
            End Select
        End If
        vOrderUserID = pRST("OrderUserID") & ""
        vSize = ""

        'Just in case if the item name clash with other item
        If gvKPPrintItemCode = "Y" Then
            ' TypeNo is concatenated unquoted, so it must be numeric; if the first match has a
            ' non-empty ItemCode, that code is printed instead of the name.
            vSQL = "Select * FROM MENUITEM"
            vSQL = vSQL & " WHERE TypeNo = " & vTypeNo
            vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName, False)
            vRST = goFC.Execute(vSQL, 0)
            vItemCode = ""
            If Not (vRST.EOF) Then
                vItemCode = vRST("ItemCode") & ""
                If vItemCode <> "" Then
                    vItemName = vItemCode
                End If
            End If
            vRST.Close()
        End If

        ' With Preview off, output goes to vsp.Device; DocName identifies the printer, department,
        ' order and slip number, and it is the text written to the log at the end.
        vsp.Preview = False
        vsp.DocName = _T("[出單機_", "") & vsp.Device & "]" & _T("[部門_", "") & pvKPName & "]" & _T("[桌次_", "") & vOrderPID & "]" & _T(" 菜條號: ", "") & pvPrintSNo

        vsp.StartDoc()
        vsp.SpaceBefore = 30
        vsp.LineSpacing = 110
        ' RED mode first prints a "<RED>" paragraph in the small red font and then returns to
        ' Arial 16; unlike the other branch, it does not move CurrentY to mvSlipTopMargin.
        If mvChkPrintKPItemRED = "Y" Then
            '30.07.2014 Print RED Blank line
            vsp.TextAlign = TextAlignSettings.taLeftTop
            vsp.FontBold = False
            vsp.FontName = "8 cpi (RED)"
            vsp.FontSize = 7
            vsp.Paragraph = "<RED>"
            vsp.FontName = "Arial"
            vsp.FontSize = 16
            vsp.CurrentX = 0
        Else
            vsp.FontName = "Arial"
            vsp.TextAlign = TextAlignSettings.taLeftTop
            vsp.FontBold = False
            vsp.FontSize = 16
            vsp.CurrentX = 0
            vsp.CurrentY = mvSlipTopMargin
        End If

        ' The table name is shown when gvHideTimeMark is Y or P or msPrintNoSeqNo is Y; otherwise
        ' the OrderPID is shown.
        Select Case gvHideTimeMark
            Case "Y", "P"
                vOrderID = vTblName
            Case Else
                '09.10.2010, IT17105, PrintNoSeqNo set to "Y"
                If msPrintNoSeqNo = "Y" Then
                    vOrderID = vTblName
                Else
                    vOrderID = vOrderPID
                End If
        End Select
        ' Example: pvKPName "K1", pvPrintSNo "12", split 2 and order ID "A5" give "K1-12-2  A5";
        ' with no split the result is "K1-12 " & mvTblPreFix & " A5".
        If pvSplitCount > 0 Then
            vSlipMsg = pvKPName & "-" & pvPrintSNo & "-" & pvSplitCount & "  " & vOrderID
        Else
            vSlipMsg = pvKPName & "-" & pvPrintSNo & " " & mvTblPreFix & " " & vOrderID
        End If
        vHeadStr = vSlipMsg
        vsp.CtlText = vHeadStr
        vsp.FontBold = False
        vsp.TextAlign = TextAlignSettings.taCenterBottom

        vsp.CurrentX = 0
        vsp.CurrentY = vsp.CurrentY + 420
        ' Zero or negative quantities switch to the red font, unless RED mode has already printed
        ' its marker.
        If vQty <= 0 Then
            If Not mvChkPrintKPItemRED = "Y" Then
                vsp.FontName = "8 cpi (RED)"
            End If
        End If

        If mvChkKPortItemTime = "Y" Then
            '17.07.2009, IT16713
            vsp.FontSize = 14
            ' Takes the first five characters of the order time, so "12:34:56" prints as "12:34";
            ' the guest count is added only when it is above zero.
            vStr = _T("點單: ", "") & LeftFS(vOrderTime, 5)
            If ValFS(pvCustTotal) > 0 Then
                vStr = vStr & _T("           客數: ", "") & pvCustTotal
            End If
            vsp.CtlText = vStr & vbNewLine
        Else
            vsp.FontSize = 9
            ' The user ID is padded to 20 characters so that the print time lines up after it.
            vStr = FixLenLeft(_T(" 點單: ", "") & vOrderUserID, 20)
            vStr = vStr & _T("印單時間:", "") & FormatFS(Now, "HH:mm:ss")
            vsp.CtlText = vStr & vbNewLine
        End If
        If mvChkPrintKPremark = "Y" Then
            '21.01.2007, 5.3.7
            If mvHRemark <> "" Then
                vsp.FontSize = 10
                vsp.CurrentY = vsp.CurrentY + 30
                vStr = "   [" & mvHRemark & "]"
                vsp.Paragraph = vStr
            End If
        End If

        If mvChkPrintKPItemRED = "Y" Then
            '30.07.2014 Print RED first Blank line
            If vQty > 0 Then
                vsp.FontName = "8 cpi"
                vsp.FontSize = 8
                vsp.CtlText = " " & vbNewLine
                vsp.CurrentY = vsp.CurrentY - 200
                vsp.FontName = "Arial"
            End If
        End If

        vsp.CurrentY = vsp.CurrentY + 20
        If vRemark <> "" Then vRemark = " <" & vRemark & ">"
        vsp.FontBold = True
        vsp.FontSize = mvKPItemFontSize

        vsp.TextAlign = TextAlignSettings.taCenterBottom

        ' Two columns: the name, left-aligned and 2800 wide, and the quantity, centred and 850
        ' wide. The caption-tail layout widens the quantity column to 900 so the caption fits
        ' after the number.
        vTableArray = "<2800|^850;"
        vsp.TableBorder = TableBorderSettings.tbTopBottom
        vsp.SpaceBefore = 30
        vsp.LineSpacing = 110
        vPrnItem = ""

        ' The caption goes either after the quantity or onto the name with "-". For example,
        ' "Soup" with caption "L" prints as "Soup-L" when tail mode is off.
        If mvKPPriceCapTail = "Y" Then
            vTableArray = "<2750|^900;"
            If vPriceCap <> "" Then
                vPrnItem = vPriceCap
            End If
        Else
            If vPriceCap <> "" Then
                vItemName = vItemName & "-" & vPriceCap
            End If
        End If

        ' Continuing the example, price 12.5 with gvKPPrintPrice Y gives "Soup-L(12.5)".
        If vPriceCap = _T("時價", "") Or gvKPPrintPrice = "Y" Then
            vItemName = vItemName & "(" & vPrice & ")"
        End If

        vItemName = vItemName & vSize & ""

        '13.05.2010 2,3,4,8,9 - No Charge Item
        If vAmt = 0 And UCase(vDelMark) = "F" Then
            vItemName = vItemName & _T("[招待]", "")
        End If
        ' A negative quantity prints the tagged name with its signed quantity, and zero prints the
        ' tagged name with fixed right-column text. A positive quantity prints the quantity, or 1
        ' on a split slip; for example, quantity 3 with tail caption "L" gives "Soup|3L;".
        Select Case vQty
            Case Is < 0
                vStr = _T("[退]", "") & vItemName & " " & vRemark & " " & CStr(vQty) & _T("|[退];", "")
                vsp.AddTable(vTableArray, "", vStr)
            Case 0
                vStr = _T("[快]", "") & vItemName & vRemark & _T("|快上;", "")
                vsp.AddTable(vTableArray, "", vStr)
            Case Is > 0
                '19.11.2010 (Home Coming)
                If pvSplitCount > 0 Then
                    vStr = vItemName & vRemark & "|" & "1" & vPrnItem & ";"
                    vsp.AddTable(vTableArray, "", vStr)
                Else
                    vStr = vItemName & vRemark & "|" & vQty & vPrnItem & ";"
                    vsp.AddTable(vTableArray, "", vStr)
                End If
        End Select

        ' A row that is itself a component type gets no component collection and goes straight to
        ' the footer.
        Select Case vItemType
            Case "A1", "T1", "AN", "TN"
                '25.05.2010 - No more sets item in second line
                GoTo L1
        End Select
        Dim vSets As Object
        vSets = ""
        'Check Sets/Promotion
        Do While Not pRST.EOF
            pRST.MoveNext()
            If pRST.EOF Then
                pRST.MoveLast()
                Exit Do
            End If

            vSetType = pRST("ItemType") & ""
            Select Case vSetType
                Case "A1", "T1", "AN", "TN"
                    vRNo = ValFS(pRST("RNo") & "")
                    vSetQty = ValFS(pRST("Qty") & "")
                    vSetRemark = pRST("Remark") & ""
                    '24.01.2017
                    If vSetRemark <> "" Then
                        vSetRemark = "-" & vSetRemark
                    End If
                    ' For a component "Rice" with quantity 2 and remark "less", line mode gives
                    ' "Rice*2 -less" on its own line, and slash mode appends "/Rice*2-less".
                    If mvKPSlipA1Line = "Y" Then
                        'Open A1 with next line
                        If vSetQty > 1 Then
                            vSetQty = "*" & vSetQty
                        Else
                            vSetQty = ""
                        End If
                        If vSets = "" Then
                            vSets = pRST("ItemName") & vSetQty & " " & vSetRemark
                        Else
                            vSets = vSets & vbNewLine & pRST("ItemName") & vSetQty & " " & vSetRemark
                        End If
                    Else
                        If vSetQty > 1 Then
                            vSets = vSets & "/" & pRST("ItemName") & "*" & vSetQty & vSetRemark
                        Else
                            vSets = vSets & "/" & pRST("ItemName") & vSetRemark
                        End If
                    End If
                    ' Unless the slip number starts with the listed character, each component
                    ' row's KSMark is set to the slip number by RNo; the main row is not updated
                    ' here.
                    If LeftFS(pvPrintSNo, 1) <> _T("補", "") Then
                        vSQL = "UPDATE ORDERI SET KSMark = " & QuotStr(pvPrintSNo, False)
                        vSQL = vSQL & " WHERE RNo = " & ValFS(vRNo)
                        goFC.Execute(vSQL, vRecAffected)
                    End If
                Case Else
                    pRST.MovePrevious()
                    Exit Do
            End Select
        Loop
        If vSets <> "" Then
            ' Components print as a second table, with an empty 150-wide column as the indent.
            vsp.AddTable("150|3500;", "", "|" & vSets & ";")
        End If
L1:

        vsp.FontName = "Arial"
        vsp.FontBold = False
        ' Pads the slip down to mvKPSlipMinLen so short slips reach a minimum length.
        If vsp.CurrentY <= mvKPSlipMinLen Then vsp.CurrentY = mvKPSlipMinLen
        ' The footer shows the operating date plus whichever of user or guest count the time line
        ' did not show.
        If mvChkKPortItemTime = "Y" Then
            '17.07.2009, IT16713
            vsp.FontSize = 10
            vStr = " (" & gOPDate & _T(")  [人員: ", "") & vOrderUserID & "]"
            vsp.CtlText = vStr
        Else
            vsp.FontSize = 10
            vStr = " (" & gOPDate & _T(")  [客數: ", "") & pvCustTotal & "]"
            vsp.CtlText = vStr
        End If

        vsp.FontSize = mvKPItemFontSize - 2
        vsp.Paragraph = ""
        vsp.CurrentY = vsp.CurrentY + 300
        vsp.TableBorder = TableBorderSettings.tbAll
        ' Prints a bordered two-cell table with mvTKSlipRemark repeated in both cells.
        vsp.AddTable("^1900|^1900;", "", mvTKSlipRemark & "|" & mvTKSlipRemark & ";")
        ' Sends "C" in the "control" font and then sets the flag, so calls made while mvBELL_FLAG
        ' stays True skip the bell.
        If Not mvBELL_FLAG Then
            '09.03.2012,Bell for every Kitchen slip printing
            vsp.FontName = "control"
            vsp.CtlText = "C"
            DoEvents()
            mvBELL_FLAG = True
        End If
        vsp.EndDoc()
        If mvLogMode = "Y" Then
            ' Appends the document name to a log file named after the printer device.
            vLOGFILE = vsp.DocName
            WriteLog(vLOGFILE, vsp.Device & ".log")
        End If
        ' Restores DocName to the executable name once the slip has been sent.
        vsp.DocName = App.EXEName

        PrintKPortTKSlip = True
        On Error Resume Next
        Exit Function

ErrorHandler:
        ErrorSave(cLNAME, "")
        Resume Next
    End Function

#End Region

End Class
