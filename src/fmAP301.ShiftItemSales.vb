' Prints the per-item sales summary for one shift, writing each line both to the print preview's
' table and, through AddFGLine, to the form's grid copy. A grouped query over order items
' left-joined to checks gives one row per type, item name, price caption and price. For each row,
' a second query adds up the complimentary units (positive price, zero amount), which are taken
' off the shown quantity and printed on a line of their own. A closing line carries running totals
' kept across the loop.
Option Strict Off
Option Explicit On

Imports C1.Win.C1FlexGrid

Partial Public Class fmAP301
	Inherits System.Windows.Forms.Form

	Private Sub ShiftReportItemSum(pvOPDate As Object, pvShiftID As Object, pvSQLwhere As Object)
		'--------------------------------------------------
		'功能:印收銀員單品統計表
		'--------------------------------------------------
		
		On Error GoTo Err_
		
		Dim moR As FitsRS
		Dim moR2 As FitsRS
		
		Dim pvItemName As Object
		Dim lvTableStyle As String
		Dim lvTableData1 As String
		Dim vLine As String
		Dim pvPrice As Object
		Dim pvPriceCap As Object
		Dim pvTypeNo As Object
		Dim nColWidth As Integer
		
		Dim pvSumQty As Object
		Dim pvSumAmt As Object
		
		Dim pvInviteSumQty As Object
		
		Dim pvTotInviteSumQty As Object
		Dim pvTotInviteSumAmt As Object
		
		
		With moPrintForm.vsp
			
			.Paragraph = ""
			moPrintForm.AddFGLine("")
			
			
			
			'1.取出每種帳單的金額, 應該都是相同的
			vSQL = ""
			vSQL = vSQL & "Select  i.TypeNo,  i.ItemName, i.PriceCap, i.Price, Sum(Qty) as SumQty, Sum(Amt) as SumAmt"
			vSQL = vSQL & "   From ORDERI i left join OCheck c "
			vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
			' The caller's clause must supply the WHERE keyword, because every condition added
			' after it starts with AND.
			vSQL = vSQL & pvSQLwhere
			vSQL = vSQL & "    AND i.Price >= 0 "
			vSQL = vSQL & "    AND i.refCheckNo <> '' "
			vSQL = vSQL & "    AND i.Qty <> 0 "
			vSQL = vSQL & "  Group By  i.TypeNo,  i.ItemName, i.PriceCap, i.Price "
			vSQL = vSQL & "  Order By  i.TypeNo,  i.ItemName, i.PriceCap, i.Price "
			moR = goFC.Execute(vSQL)
			
			' The header prints only when there are rows, but the total line always prints,
			' showing zeros when there are none.
			' Every row string must give these four #-separated fields and end with ;.
			lvTableStyle = "1700#>580#>500#>680;"
			lvTableData1 = _T("單品項目#單價#數#金額;")
			If moR.EOF = False Then
				.FontBold = False
				.FontSize = 10
				vLine = _T("單品銷售統計")
				.Paragraph = vLine
				moPrintForm.AddFGLine(vLine)
				
				.AddTable(lvTableStyle, "", lvTableData1)
				moPrintForm.AddFGLine(lvTableData1)
			End If
			
			pvTotInviteSumQty = 0
			pvTotInviteSumAmt = 0
			
			Do While moR.EOF = False
				
				pvItemName = moR("ItemName") & ""
				pvTypeNo = ValFS(moR("TypeNo") & "")
				pvPrice = ValFS(moR("Price") & "")
				pvPriceCap = moR("PriceCap") & ""
				pvPrice = ValFS(moR("Price") & "")
				
				pvSumQty = ValFS(moR("SumQty") & "")
				pvSumAmt = ValFS(moR("SumAmt") & "")
				
				If pvPriceCap <> "" Then
					pvItemName = pvItemName & "-" & pvPriceCap
				End If
				
				'1.取出Invite的數量
				vSQL = ""
				vSQL = vSQL & "Select  Sum(Qty) as SumQty"
				vSQL = vSQL & "   From ORDERI i left join OCheck c "
				vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
				vSQL = vSQL & pvSQLwhere
				' These conditions tie the count to exactly the group being printed; the type
				' number and price go in unquoted as numbers.
				vSQL = vSQL & "    AND i.ItemName = " & QuotStr(moR("ItemName") & "")
				vSQL = vSQL & "    AND i.typeno = " & pvTypeNo
				vSQL = vSQL & "    AND i.pricecap = " & QuotStr(pvPriceCap)
				vSQL = vSQL & "    AND i.price = " & pvPrice
				vSQL = vSQL & "   AND ( i.Price > 0 AND i.Amt = 0 ) "
				vSQL = vSQL & "    AND i.refCheckNo <> '' "
				vSQL = vSQL & "    AND i.Qty <> 0 "
				moR2 = goFC.Execute(vSQL)
				pvInviteSumQty = ValFS(moR2("SumQty") & "")
				'如果有送的數量要減它
				
				
				pvTotInviteSumQty = pvTotInviteSumQty + pvSumQty
				' The totals add the full grouped quantity and amount, with complimentary units
				' not taken off: 5 sold with 2 complimentary shows 3 on the item line but adds 5
				' to the total.
				pvTotInviteSumAmt = pvTotInviteSumAmt + pvSumAmt
				
				
				
				
				vLine = pvItemName & "#"
				vLine = vLine & pvPrice & "#"
				' A zero net quantity leaves the cell blank. For example, 3 sold with all 3
				' complimentary gives an empty quantity, and the 3 then appears only on the
				' complimentary line.
				If pvSumQty - pvInviteSumQty = 0 Then
					vLine = vLine & "#"
				Else
					vLine = vLine & pvSumQty - pvInviteSumQty & "#"
				End If
				If pvSumAmt = 0 Then
					vLine = vLine & ";"
				Else
					vLine = vLine & pvSumAmt & ";"
				End If
				
				
				.AddTable(lvTableStyle, lvTableData1, vLine, "", "", True)
				moPrintForm.AddFGLine(vLine)
				
				If pvInviteSumQty <> 0 Then
					' The complimentary line shows the price and quantity but leaves the amount
					' empty.
					vLine = _T("  -招待份數-") & "#"
					vLine = vLine & pvPrice & "#"
					vLine = vLine & pvInviteSumQty & "#"
					vLine = vLine & ";"
					.AddTable(lvTableStyle, lvTableData1, vLine, "", "", True)
					moPrintForm.AddFGLine(vLine)
				End If
				
				
				
				moR.MoveNext()
			Loop 
			
			'合計,
			vLine = "#"
			vLine = vLine & _T("合計") & "#"
			vLine = vLine & pvTotInviteSumQty & "#"
			vLine = vLine & pvTotInviteSumAmt & ";"
			.AddTable(lvTableStyle, lvTableData1, vLine, "", "", True)
			moPrintForm.AddFGLine(vLine)
			
			moPrintForm.AddFGLine("")
			
		End With
		
		On Error Resume Next
		Exit Sub
		
Err_: 
		' After the error is logged, Resume Next carries on at the statement after the one that
		' failed, so an error does not end the report.
		ErrorProc("fmAP213_ShiftReportItemSum")
		Resume Next
	End Sub


End Class
