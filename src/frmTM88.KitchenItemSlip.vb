' Prints one kitchen slip for the order item at the current row of a recordset. It reads the row's
' fields and builds the slip text, then drives the form's vsp print document from StartDoc to
' EndDoc. For a set item, it walks the shared recordset through the add-on rows that follow and
' then steps back one row. A bell code is sent only while mvBELL_FLAG is False, and the flag is
' then set. Any error is logged, execution resumes, and the function returns False.
Imports AP220.bmBase
Imports AP220.bm88App
Imports AP220.bmTM88
Imports AP220.bmVBCommonFun

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' pRST is passed ByRef and its cursor moves for set items. pvPrintSNo labels both the document
    ''' name and the header. pvKPItem and pvItemCount fill in the item index and the total count on
    ''' the slip.
    ''' </summary>
    Private Function PrintKPortItem(ByRef pRST As FitsRS, ByVal pvPrintSNo As Integer, ByVal pvKPItem As String, ByVal pvItemCount As Integer, ByVal pvServID As String)
        'Modified: 2008/10/20
        '(1) 改ClassFlexSt為直接資料庫存取
        On Error GoTo Err_Handler


        Dim vsTmp As String
        Dim vsTmpF As String
        Dim vbPrintErr As Boolean = False

        ' Stays False unless the document reaches EndDoc with no error raised on the way.
        PrintKPortItem = False

        Dim rsRNo
        Dim vsSpacer As String
        Dim rsOrderPID
        Dim rsTblName
        Dim rsOrderTime
        Dim rsListNo
        Dim rsItemName
        Dim rsItemType
        Dim rsQty
        Dim rsPriceCap
        Dim rsRemark
        Dim rsAmt
        Dim rsPrice

        ' Each field is read once into a local. Qty, Amt and Price are joined to an empty string
        ' before ValFS, so a null field still converts to a number.
        rsRNo = pRST("RNo")
        rsOrderPID = pRST("OrderPID")
        rsTblName = pRST("TblName") & ""
        rsOrderTime = pRST("OrderTime")
        rsListNo = pRST("ListNo")
        rsItemName = pRST("ItemName")
        rsItemType = pRST("ItemType")
        rsQty = bmBase.ValFS(pRST("Qty") & "")
        rsPriceCap = pRST("PriceCap")
        rsRemark = pRST("Remark")
        rsAmt = bmBase.ValFS(pRST("Amt") & "")
        rsPrice = bmBase.ValFS(pRST("Price") & "")

        ' When the item name already ends with ")", the two captions listed below are cleared so
        ' they are not appended to the name later.
        If bmBase.RightFS(rsItemName, 1) = ")" Then
            Select Case rsPriceCap
                Case bmBase._T("例", ""), bmBase._T("小", "")
                    rsPriceCap = ""
                Case Else
            End Select
        End If

        With vsp
            .Preview = False
            .DocName = bmBase._T(".出菜條號: ", "") & pvPrintSNo
            .StartDoc()

            .SpaceBefore = 50
            .LineSpacing = 110
            .TextAlign = 0
            .FontBold = True
            .FontSize = 16
            .CurrentX = 300
            ' Modes "Y" and "P" print the table name after the slip number. Any other value prints
            ' OrderPID instead.
            Select Case gvHideTimeMark
                Case "Y"
                    .CtlText = pvPrintSNo & bmBase._T("  桌號: ", "") & rsTblName & "" & vbNewLine
                Case "P"
                    .CtlText = pvPrintSNo & bmBase._T("  桌號: ", "") & rsTblName & "" & vbNewLine
                Case Else
                    .CtlText = pvPrintSNo & bmBase._T("  桌號: ", "") & rsOrderPID & "" & vbNewLine
            End Select
            .FontBold = False
            .FontSize = 10


            .TextAlign = 6

            '== 1) 點單時間 + 印單時間
            vsTmp = bmBase._T(" 點單時間:", "") & bmBase.LeftFS(rsOrderTime, 5) _
                    & "    " & bmBase._T("印單時間:", "") & bmBase.FormatFS(Now(), "HH:mm:ss")
            .CtlText = vsTmp & vbNewLine
            .CurrentY = .CurrentY + 50
            ' A quantity of zero or less switches to the red font for the server and item-index
            ' lines, until Arial is set below.
            If rsQty <= 0 Then
                .FontName = "8 cpi (RED)"
            End If

            '== 2) 服務員:(登入者)
            vsTmp = bmBase._T(" 服務員: ", "") & pvServID
            .CtlText = vsTmp & vbNewLine
            .CurrentY = .CurrentY + 50


            '== 3) 第0項 (品名<-退>)   份
            .FontBold = True
            .FontSize = 14
            vsTmp = " " & bmBase._T(" 第", "") & pvKPItem & bmBase._T("項", "")
            .CtlText = vsTmp & vbNewLine

            .FontName = "Arial"
            .FontBold = True
            .FontSize = mvKPItemFontSize
            .TextAlign = 6
            .TextAlign = 6

            ' This is the column format for AddTable: a left-aligned name cell 2800 wide and a
            ' centred quantity cell 850 wide. In each row, "|" splits the cells and ";" ends the
            ' row.
            vsSpacer = "<2800|^850;"

            .TableBorder = 3
            .SpaceBefore = 50
            .LineSpacing = 110

            If rsPriceCap <> "" Then
                rsItemName = rsItemName & "-" & rsPriceCap
            End If

            If rsPriceCap = bmBase._T("時價", "") Or gvKPPrintPrice = "Y" Then
                rsItemName = rsItemName & "(" & rsPrice & ")"
            End If

            If rsRemark <> "" Then
                rsRemark = " <" & rsRemark & ">"
            End If

            ' A negative quantity is printed as a positive count with a marker; for example, Qty
            ' -2 prints 2. With mvKPAlertQty set to "Y", a quantity above 1 adds "(*)".
            If rsQty < 0 Then
                vsTmp = bmBase._T("[退]", "") & rsItemName & " " & rsQty * -1 & bmBase._T("份|[退];", "")
            Else
                If mvKPAlertQty = "Y" And ValFS(rsQty) > 1 Then
                    vsTmp = rsItemName & rsRemark & "(" & "*" & ")" & "|" & rsQty & ";"
                Else
                    vsTmp = rsItemName & rsRemark & "|" & rsQty & ";"
                End If
            End If

            ' When both quantity and amount are zero, a marker row replaces whatever row was built
            ' above. This check runs last, so it takes precedence.
            If rsQty = 0 And rsAmt = 0 Then
                vsTmp = bmBase._T("[快]", "") & rsItemName & rsRemark & bmBase._T("|快上;", "")
            End If
            .AddTable(vsSpacer, "", vsTmp)


            '== 4) (選項)-(套餐內容)
            'Print this Item and Add-ons
            If rsItemType = "S1" Or rsItemType = "SN" Then
                ' After an S1 or SN item, the rows that follow with types A1, T1, AN or TN print
                ' as indented "-(name)" lines. The loop stops at the first row of another type, or
                ' at EOF.
                pRST.MoveNext()
                Do While Not pRST.EOF
                    rsItemType = pRST("ItemType") & ""
                    rsItemName = pRST("ItemName") & ""
                    rsQty = pRST("Qty") & ""

                    Select Case rsItemType
                        Case "A1", "T1", "AN", "TN"
                            .CtlText = "    " & "-" & "(" & rsItemName & ")" & vbNewLine
                            pRST.MoveNext()
                        Case Else
                            Exit Do
                    End Select
                Loop
                ' Stepping back leaves the cursor on the last add-on row printed, so a following
                ' MoveNext reaches the first row not printed. No step back is made at EOF.
                If Not pRST.EOF Then
                    pRST.MovePrevious()
                End If
            End If
            .CurrentY = .CurrentY + 50
            .FontSize = 12


            ' Short slips are padded down to mvKPSlipMinLen before the footer is printed.
            If .CurrentY <= mvKPSlipMinLen Then .CurrentY = mvKPSlipMinLen
            .CtlText = "  <" & gOPDate & bmBase._T("> 共", "") & pvItemCount & bmBase._T("項", "")

            If mvKPAddTblName = "Y" Then
                .FontSize = 14
                .FontBold = True
                .Paragraph = ""
                vsTmp = "" & rsTblName
                .Paragraph = vsTmp
            End If

            If Not mvBELL_FLAG Then
                .FontName = "control"
                .CtlText = "C"
                Call bmBase.DoEvents()
                mvBELL_FLAG = True
            End If

            Call .EndDoc()

            If mvLogMode = "Y" Then
                vsTmp = vsp.DocName
                ' The log file is named after the print device, and each entry is the slip's
                ' document name.
                Call bmBase.WriteLog(vsTmp, vsp.Device & ".log")
            End If

            ' The document name is reset after EndDoc, so the next document does not carry this
            ' slip's number.
            vsp.DocName = App.EXEName

            PrintKPortItem = Not vbPrintErr
        End With
        On Error Resume Next
        Exit Function
' After the error is logged, vbPrintErr makes the function return False. Resume Next carries on
' with the following statement.
Err_Handler:
        Call bmBase.ErrorSave("PrintKPortItem", "")
        vbPrintErr = True
        Resume Next
    End Function
End Class
