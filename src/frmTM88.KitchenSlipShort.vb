' Prints one short-format kitchen slip for the current order-item row of pRST through the vsp
' print control, then returns whether it ran without a runtime error. It reads the row's fields
' and may look up a menu remark and an item code in MENUITEM. It then writes a title line, time
' and header lines, and one item table row whose wording depends on the sign of the quantity. For
' items that are not A1/T1/AN/TN, it reads forward over the A1/T1/AN/TN rows that follow, prints
' them as one extra line and stamps each with KSMark, leaving pRST on the last row it consumed. TK
' rows under the TK customer app go to PrintKPortTKSlip instead, and the form-level mvBELL_FLAG
' makes the bell control code go out only while that flag is still False.
Option Strict Off
Option Explicit On
Partial Public Class frmTM88
	Inherits System.Windows.Forms.Form
	
	
	'2011.03.21 防廚房印表多開
	
	
	
	'======================================================================
	Public Function PrintKPortShortSize(ByRef pRST As FitsRS, ByVal pvPrintSNo As String, ByVal pvSplitCount As Integer, ByVal pvCustTotal As Integer, ByVal pvKPName As String) As Object
		' Any runtime error goes to ErrorSave and then resumes at the statement after the one that
		' failed, so the rest of the slip is still attempted, and the function returns False.
		On Error GoTo PrintKPortShortSize_Err
		' Only the error handler sets this flag, and the final return value is its negation.
		Dim lbPrintErr As Boolean = False
		'======================================================================
		Dim vsOrderPID As Object
		Dim VSText1 As Object
		Dim vsTblName As Object
		Dim vsOrderTime As Object
		
		Dim vwOrderI As FitsRS
		
		Dim vsItemType As Object
		Dim vsNextItemType As Object
		
		'2002.10.03
		
		Dim vsPrevItemName, vsPrevRemark As Object
		Dim vsMenuRemark As Object
		Dim vsA1Remark, vsPrevRemark2 As Object
		Dim vnPrevQty, vnCurrentQty As Object
		Dim vnItemPrice As Object
		Dim vnRNO As Object
		
		Dim vsPrintCommand As String
		Dim vsTitleText As Object
		Dim vsItemCode As Object
		'2005.09.01擇餐牌菜條號不放桌名
		Dim vsPagerSNo As Object
		Dim vsTableText As Object
		Dim vsOrderUserID As Object
		
		Dim vnTypeNo As Object
		Dim vnDelMark As Object
		Dim vnPriceCap As Object
		Dim vsPriceCap As Object
		
		Dim vsTableFormat As Object
		
		Dim vnMinusAmt As Object
		
		Dim vsChkTK As Object
		Dim vsLogText As String
		
		' The return stays False unless the TK branch or the normal end of the function is
		' reached.
		PrintKPortShortSize = False
		vnRNO = pRST.Item("RNo")
		vsOrderPID = pRST.Item("OrderPID") & ""
		vsTblName = pRST.Item("TblName") & ""
		vsOrderTime = pRST.Item("OrderTime") & ""
		
		vsPagerSNo = pRST.Item("ListNo")
		vsPrevItemName = pRST.Item("ItemName")
		vsItemType = pRST.Item("ItemType")
		vnCurrentQty = ValFS(pRST.Item("Qty") & "")
		vnPriceCap = pRST.Item("PriceCap")
		vsPrevRemark = pRST.Item("Remark")
		vnMinusAmt = ValFS(pRST.Item("Amt") & "")
		
		vnTypeNo = pRST.Item("TypeNo")
		vnDelMark = pRST.Item("DelMark") & ""
		
		vnItemPrice = ValFS(pRST.Item("Price") & "")
		vsChkTK = pRST.Item("RefKPType") & ""
		
		' Both the row and the application must be TK, and then this routine prints nothing
		' itself.
		If vsChkTK = "TK" And gvCustApp = "TK" Then
			Call PrintKPortTKSlip(pRST, pvPrintSNo, pvSplitCount, pvCustTotal, pvKPName)
			PrintKPortShortSize = True
			Exit Function
		End If
		' When the item name ends in ")", a price cap of 例 or 小 is cleared, so no size is appended
		' to the name further down.
		If RightFS(vsPrevItemName, 1) = ")" Then 'A1/T1後面不出現小杯之類的
			Select Case vnPriceCap
				Case _T("例", ""), _T("小", "")
					vnPriceCap = ""
			End Select
		End If
		vsOrderUserID = pRST.Item("OrderUserID") & ""
		vsMenuRemark = "" '2010.06.18新政策不要出單之Remark
		
		' Set items S2/SX/S3 match MENUITEM by name only, below TypeNo 900 and ordered by TypeNo,
		' so the first match has the lowest type. Other items must match both TypeNo and name.
		' Only the first row's Remark is used.
		If mvKPPrintMenuRemark = "Y" Then
			Select Case vsItemType
				Case "S2", "SX", "S3" '套餐用節目資料的REMARK
					
					vSQL = "Select * FROM MENUITEM"
					vSQL = vSQL & " WHERE ItemName = " & QuotStr(vsPrevItemName, False)
					vSQL = vSQL & "  and typeno < 900 " '去掉點五
					vSQL = vSQL & "  Order By TypeNo "
					vwOrderI = goFC.Execute(vSQL)
					If Not vwOrderI.EOF Then
						vsMenuRemark = vwOrderI.Item("Remark") & ""
					End If
				Case Else
					
					vSQL = "Select * FROM MENUITEM"
					vSQL = vSQL & " WHERE TypeNo = " & vnTypeNo
					vSQL = vSQL & "   AND ItemName = " & QuotStr(vsPrevItemName, False)
					vwOrderI = goFC.Execute(vSQL)
					If Not vwOrderI.EOF Then
						vsMenuRemark = vwOrderI.Item("Remark") & ""
					End If
			End Select
		End If
		'2002.09.18
		'[出單縮小]品名需加上菜單代號，出單前五碼
		'若此時要求出單時出品項代號，此時需蓋掉品名
		If gvKPPrintItemCode = "Y" Then
			' A non-empty ItemCode replaces the item name, so every later suffix (cap, price,
			' remark, [招待]) is attached to the code instead.
			vSQL = "Select * FROM MENUITEM"
			vSQL = vSQL & " WHERE TypeNo = " & vnTypeNo
			vSQL = vSQL & "   AND ItemName = " & QuotStr(vsPrevItemName, False)
			vwOrderI = goFC.Execute(vSQL)
			vsItemCode = ""
			If Not vwOrderI.EOF Then
				vsItemCode = vwOrderI.Item("ItemCode") & ""
				If vsItemCode <> "" Then '不一定會有品代號
					vsPrevItemName = vsItemCode
				End If
			End If
		End If
		
		
		vsp.Preview = False
		
		' DocName carries device, department, table and slip number, and it is also the text
		' written to the log file after EndDoc.
		vsp.DocName = _T("[出單機_", "") & vsp.Device & "]" & _T("[部門_", "") & pvKPName & "]" & _T("[桌次_", "") & vsOrderPID & "]" & _T(" 菜條號: ", "") & pvPrintSNo
		
		
		vsp.StartDoc()
		vsp.SpaceBefore = 30
		vsp.LineSpacing = 110
		' Red mode first prints a "<RED>" paragraph in the red printer font. The plain branch
		' instead places the first line at mvSlipTopMargin.
		If mvChkPrintKPItemRED = "Y" Then
			vsp.TextAlign = 0
			vsp.FontBold = False
			vsp.FontName = "8 cpi (RED)"
			vsp.FontSize = 7
			vsp.Paragraph = "<RED>"
			vsp.FontName = "Arial"
			vsp.FontSize = 16
			vsp.CurrentX = 0
			
		Else
			vsp.FontName = "Arial"
			vsp.TextAlign = 0
			vsp.FontBold = False
			vsp.FontSize = 16
			vsp.CurrentX = 0
			vsp.CurrentY = mvSlipTopMargin
		End If
		'2008.11.19不印加菜客數等
		Select Case gvHideTimeMark
			Case "Y", "P"
				vsTableText = vsTblName
			Case Else
				If msPrintNoSeqNo = "Y" Then
					vsTableText = vsTblName
				Else
					vsTableText = vsOrderPID
				End If
		End Select
		
		
		'2007.08.18方桌為 1-101 3號
		If pvSplitCount > 0 Then
			vsPrintCommand = pvKPName & "-" & pvPrintSNo & "-" & CStr(pvSplitCount) & "  " & vsTableText
		Else
			vsPrintCommand = pvKPName & "-" & pvPrintSNo & " " & mvTblPreFix & " " & vsTableText
		End If
		vsTitleText = vsPrintCommand
		
		vsp.CtlText = vsTitleText
		vsp.FontBold = False
		vsp.TextAlign = 6
		vsp.CurrentX = 0
		vsp.CurrentY = vsp.CurrentY + 420
		' A zero or negative quantity switches to the red font here, unless red mode already
		' handled colour at the top.
		If vnCurrentQty <= 0 Then
			If mvChkPrintKPItemRED <> "Y" Then
				vsp.FontName = "8 cpi (RED)"
				
			End If
		End If
		
		
		' SVCSE prints the order time and, except for K3 rows, that time plus 15 minutes as the
		' serve time.
		If gvCustApp = "SVCSE" Then
			
			vsp.FontSize = 12
			vsp.Paragraph = _T("點單時間: ", "") & vsOrderTime
			Select Case pRST.Item("RefKPType") & ""
				Case "K3"
				Case Else
					vsp.Paragraph = _T("出單時間: ", "") & FormatFS(DateAdd("n", 15, vsOrderTime), "HH:mm:ss")
			End Select
		Else
			
			If mvChkKPortItemTime = "Y" Then
				vsp.FontSize = 14
				VSText1 = _T("點單: ", "") & LeftFS(vsOrderTime, 5)
				' The customer count is appended only when it is above zero.
				If ValFS(pvCustTotal) > 0 Then VSText1 = VSText1 & "           客數: " & pvCustTotal
				
				vsp.CtlText = VSText1 & vbCrLf
			Else
				vsp.FontSize = 9
				VSText1 = FixLenLeft(_T(" 點單: ", "") & vsOrderUserID, 20)
				VSText1 = VSText1 & _T("印單時間:", "") & FormatFS(Now, "HH:mm:ss")
				vsp.CtlText = VSText1 & vbCrLf
			End If
		End If
		'ADD 參數來決定ST 200102
		If mvChkPrintKPremark = "Y" Then
			If mvHRemark <> "" Then '2008.12.10加開關
				vsp.FontSize = 10
				vsp.CurrentY = vsp.CurrentY + 30
				VSText1 = "   [" & mvHRemark & "]"
				vsp.Paragraph = VSText1 '2006.01.16改為在出單的上面印
			End If
		End If
		If mvChkPrintKPItemRED = "Y" Then
			' In red mode a positive item gets a blank 8 cpi line, and the cursor then moves back
			' up 200 before the item is printed.
			If vnCurrentQty > 0 Then
				vsp.FontName = "8 cpi"
				vsp.FontSize = 8
				vsp.CtlText = " " & vbCrLf
				vsp.CurrentY = vsp.CurrentY - 200
				vsp.FontName = "Arial"
			End If
		End If
		
		vsp.CurrentY = vsp.CurrentY + 20
		
		If vsPrevRemark <> "" Then
			vsPrevRemark = " <" & vsPrevRemark & ">"
		End If
		
		'-----------------------------------------------------------------
		vsp.FontBold = True
		vsp.FontSize = mvKPItemFontSize
		vsp.TextAlign = 6
		' Two columns: the name left-aligned and 2800 wide, the quantity centred and 850 wide.
		' With mvKPPriceCapTail the quantity column widens to 900 and the cap prints after the
		' quantity instead of as "-cap" after the name.
		vsTableFormat = "<2800|^850;"
		'-----------------------------------------------------------------
		vsp.TableBorder = 3
		vsp.SpaceBefore = 30
		vsp.LineSpacing = 110
		vsPriceCap = ""
		
		If mvKPPriceCapTail = "Y" Then
			vsTableFormat = "<2750|^900;"
			
			If vnPriceCap <> "" Then
				vsPriceCap = vnPriceCap
			End If
		Else
			If vnPriceCap <> "" Then
				vsPrevItemName = vsPrevItemName & "-" & vnPriceCap
			End If
		End If
		' A market-price cap or gvKPPrintPrice appends the unit price in parentheses, for example
		' "Fish(350)".
		If vnPriceCap = _T("時價", "") Or gvKPPrintPrice = "Y" Then
			vsPrevItemName = vsPrevItemName & "(" & vnItemPrice & ")"
		End If
		
		vsPrevItemName = vsPrevItemName & vsMenuRemark & ""
		
		' A zero amount with DelMark "F" or "f" marks the item as complimentary.
		If vnMinusAmt = 0 And UCase(vnDelMark) = "F" Then
			vsPrevItemName = vsPrevItemName & _T("[招待]", "")
		End If
		
		
		' A negative quantity prints return marks with the signed quantity. Zero prints a rush
		' line and skips the combo gathering. A positive quantity with a split count prints
		' quantity 1 for this split slip and also skips gathering.
		Select Case vnCurrentQty
			Case Is < 0
				VSText1 = _T("[退]", "") & vsPrevItemName & " " & vsPrevRemark & " " & CStr(vnCurrentQty) & vsPriceCap & _T("|[退];", "")
				
				vsp.AddTable(vsTableFormat, "", VSText1)
				
			Case 0
				VSText1 = _T("[快]", "") & vsPrevItemName & vsPrevRemark & _T("|快上;", "")
				
				vsp.AddTable(vsTableFormat, "", VSText1)
				GoTo PrintKPortShortSize_Tail
				
			Case Is > 0
				If pvSplitCount > 0 Then
					VSText1 = vsPrevItemName & vsPrevRemark & "|" & "1" & vsPriceCap & ";"
					vsp.AddTable(vsTableFormat, "", VSText1)
					GoTo PrintKPortShortSize_Tail
				Else
					
					VSText1 = vsPrevItemName & vsPrevRemark & "|" & vnCurrentQty & vsPriceCap & ";"
					vsp.AddTable(vsTableFormat, "", VSText1)
				End If
		End Select
		
		
		Select Case vsItemType
			Case "A1", "T1", "AN", "TN"
			Case Else
				vsPrevRemark2 = ""
				' The loop consumes consecutive A1/T1/AN/TN rows after the main item. At EOF it
				' steps back to the last row so the recordset is not left past the end.
				Do While Not pRST.EOF
					pRST.MoveNext()
					If pRST.EOF Then
						pRST.MoveLast()
						Exit Do
					Else
						vsNextItemType = pRST.Item("ItemType") & ""
						Select Case vsNextItemType
							'2002.10.03 A1T1的共通組合屬性
							Case "A1", "T1", "AN", "TN"
								' With rows X qty 2 and Y qty 1, line mode builds "X*2 " and "Y "
								' on separate lines, while the other mode builds "/X*2/Y".
								vnRNO = ValFS(pRST.Item("RNo") & "")
								vnPrevQty = ValFS(pRST.Item("Qty") & "")
								vsA1Remark = pRST.Item("Remark") & ""
								If vsA1Remark <> "" Then vsA1Remark = "-" & vsA1Remark
								If mvKPSlipA1Line = "Y" Then '97.09.01加開關看要不要排在一起( 1 , * ,  )
									If vnPrevQty > 1 Then
										vnPrevQty = "*" & vnPrevQty
									Else
										vnPrevQty = ""
									End If
									If vsPrevRemark2 = "" Then
										vsPrevRemark2 = pRST.Item("ItemName") & vnPrevQty & " " & vsA1Remark
									Else
										vsPrevRemark2 = vsPrevRemark2 & vbCrLf _
															& pRST.Item("ItemName") & vnPrevQty & " " & vsA1Remark
										
									End If
								Else
									If vnPrevQty > 1 Then
										vsPrevRemark2 = vsPrevRemark2 & "/" & pRST.Item("ItemName") & "*" & vnPrevQty & vsA1Remark
										
									Else
										vsPrevRemark2 = vsPrevRemark2 & "/" & pRST.Item("ItemName") & vsA1Remark
									End If
								End If
								
								
								' Slip numbers that start with 補 leave KSMark untouched, so a
								' reprint does not overwrite the stamp from the first print.
								If LeftFS(pvPrintSNo, 1) <> _T("補", "") Then
									vSQL = "UPDATE ORDERI SET KSMark = " & QuotStr(pvPrintSNo, False)
									vSQL = vSQL & " WHERE RNo = " & ValFS(vnRNO)
									goFC.Execute(vSQL, vRecAffected)
								End If
								
							Case Else
								
								' On a non-combo row the loop steps back one row, so that row is
								' not consumed here.
								pRST.MovePrevious()
								Exit Do
						End Select
					End If
				Loop 
				If vsPrevRemark2 <> "" Then
					vsp.AddTable("150|3500;", "", "|" & vsPrevRemark2 & ";")
				End If
		End Select
PrintKPortShortSize_Tail: 
		vsp.FontName = "Arial"
		vsp.FontBold = False
		
		' Short slips are padded to the minimum length before the footer.
		If vsp.CurrentY <= mvKPSlipMinLen Then vsp.CurrentY = mvKPSlipMinLen
		
		
		' The footer shows the operating date with either the order user or the customer count,
		' whichever the header did not show.
		If mvChkKPortItemTime = "Y" Then
			vsp.FontSize = 10
			VSText1 = " (" & gOPDate & _T(")  [人員: ", "") & vsOrderUserID & "]"
			vsp.CtlText = VSText1
		Else
			vsp.FontSize = 10
			VSText1 = " (" & gOPDate & _T(")  [客數: ", "") & pvCustTotal & "]"
			vsp.CtlText = VSText1
		End If
		
		'2003.01.01想要把桌子的名稱改大
		If mvKPAddTblName = "Y" Then
			vsp.FontSize = mvKPItemFontSize + 2
			vsp.FontBold = True
			vsp.Paragraph = ""
			vsp.CurrentY = vsp.CurrentY + 300
			VSText1 = _T("   桌: ", "") & vsTblName
			vsp.Paragraph = VSText1
		End If
		
		' The control font sends "C" only while mvBELL_FLAG is False. Setting it True keeps later
		' slips silent until that flag is cleared.
		If Not mvBELL_FLAG Then
			vsp.FontName = "control"
			vsp.CtlText = "C"
			Call DoEvents()
			mvBELL_FLAG = True
		End If
		vsp.EndDoc()
		If mvLogMode = "Y" Then
			vsLogText = vsp.DocName
			WriteLog(vsLogText, vsp.Device & ".log")
		End If
		
		' DocName is reset after the log so the next print job does not inherit this slip's name.
		vsp.DocName = App.EXEName
		'--------------------------------------------
		PrintKPortShortSize = Not lbPrintErr
		' Once the function is exiting, later errors are ignored.
		On Error Resume Next
		Exit Function
PrintKPortShortSize_Err: 
		ErrorSave("PrintKPortShortSize", "")
		lbPrintErr = True
		' Resume Next continues the slip after the failed statement, and the flag turns the final
		' result into False.
		Resume Next
		'--------------------------------------------
	End Function
End Class
