' Prints a cash-count section into the print preview on moPrintForm.vsp and passes each printed
' line to moPrintForm.AddFGLine as well. With no saved count under the AP7/AP209 settings, it
' prints a blank grid of fixed denominations to fill in by hand. With a saved count, it prints
' that saved table instead, plus a difference line when the saved total differs from the amount
' passed in. The two checkbox handlers hand their control to bmbk3.SetChkSetting, and udt_DaySum
' holds one day's summary figures.
Option Explicit On

Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

#Region " Local Variables "

#End Region

    ''' <summary>
    ''' Both handlers pass sender, the checkbox that changed, rather than a named control.
    ''' </summary>
    Private Sub chkNILists_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkNILists.CheckedChanged
        bmbk3.SetChkSetting(sender)
    End Sub
    Private Sub chkProdDeptTotal_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkProdDeptTotal.CheckedChanged
        bmbk3.SetChkSetting(sender)
    End Sub
    ''' <summary>
    ''' Declared without a return type, so the Boolean result comes back as Object; it is True only
    ''' when every row was added, and after an error any rows already added stay in the preview.
    ''' </summary>
    Private Function PrintCashCount(ByVal pvCashamt As Decimal)
        On Error GoTo ErrHandler
        Dim lsCashCount As String, lsCellStr As String, lcCashTotal As Decimal
        ' Columns are separated by "#" and each row ends with ";", matching the three-field cell
        ' strings built below.
        Dim lsFmt As String = ">1100#>700#>900;"
        Dim lsCapFmt As String = _T("面 額#數 量#金 額;")
        Dim lsTitle As String
        PrintCashCount = False
        lsCashCount = GetSetting("AP7", "AP209", "CashCount", "")
        lcCashTotal = ValFS(GetSetting("AP7", "AP209", "CashTotal", ""))
        With moPrintForm.vsp
            lsTitle = "  " & _T("點鈔表")
            .Paragraph = lsTitle
            moPrintForm.AddFGLine(lsTitle)
            If lsCashCount = "" Then
                .AddTable(lsFmt, "", lsCapFmt)
                moPrintForm.AddFGLine(lsCapFmt)

                ' Each denomination row fills only its first cell; "2000##;" gives 2000 followed
                ' by two empty cells.
                lsCellStr = "2000##;"
                .AddTable(lsFmt, lsCapFmt, lsCellStr, , , True)
                moPrintForm.AddFGLine(lsCellStr)

                lsCellStr = "1000##;"
                .AddTable(lsFmt, lsCapFmt, lsCellStr, , , True)
                moPrintForm.AddFGLine(lsCellStr)

                lsCellStr = "500##;"
                .AddTable(lsFmt, lsCapFmt, lsCellStr, , , True)
                moPrintForm.AddFGLine(lsCellStr)

                lsCellStr = "200##;"
                .AddTable(lsFmt, lsCapFmt, lsCellStr, , , True)
                moPrintForm.AddFGLine(lsCellStr)

                lsCellStr = "100##;"
                .AddTable(lsFmt, lsCapFmt, lsCellStr, , , True)
                moPrintForm.AddFGLine(lsCellStr)

                lsCellStr = "50##;"
                .AddTable(lsFmt, lsCapFmt, lsCellStr, , , True)
                moPrintForm.AddFGLine(lsCellStr)

                lsCellStr = "10##;"
                .AddTable(lsFmt, lsCapFmt, lsCellStr, , , True)
                moPrintForm.AddFGLine(lsCellStr)

                lsCellStr = "5##;"
                .AddTable(lsFmt, lsCapFmt, lsCellStr, , , True)
                moPrintForm.AddFGLine(lsCellStr)

                lsCellStr = "1##;"
                .AddTable(lsFmt, lsCapFmt, lsCellStr, , , True)
                moPrintForm.AddFGLine(lsCellStr)

                ' The total row switches to a two-column format, so lsFmt no longer holds the
                ' three-column layout after this point.
                lsFmt = ">1400#>2000;"
                lsCellStr = _T("點鈔金額#;")
                .AddTable(lsFmt, lsCapFmt, lsCellStr, , , True)
                moPrintForm.AddFGLine(lsCellStr)

            Else
                ' The saved string is passed whole, so it can hold several rows at once.
                .AddTable(lsFmt, lsCapFmt, lsCashCount)
                moPrintForm.AddFGLine(lsCashCount)
                ' A saved total of 1050 against pvCashamt of 1000 prints 50 in gAmtFmt, and a
                ' short count prints a negative figure.
                If lcCashTotal <> pvCashamt Then
                    .CurrentY = .CurrentY + 200
                    lsCellStr = "      (找零誤差:" & FormatFS(lcCashTotal - pvCashamt, gAmtFmt) & ")"
                    .Paragraph = lsCellStr
                    moPrintForm.AddFGLine(lsCellStr)
                End If
            End If


            ' Both branches end with the same gap and blank line, so the section is followed by
            ' space before the next output.
            .CurrentY = .CurrentY + 200
            moPrintForm.AddFGLine()
        End With
        PrintCashCount = True
ExitPrint:
        ' Errors are ignored from here on, so leaving the function cannot fail again.
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorProc("fmAP301_PrintCashCount")
        Resume ExitPrint
    End Function

    ''' <summary>
    ''' Holds one day's order, discount, tax, payment and count totals, together with the user, POS
    ''' and store identifiers.
    ''' </summary>
    Public Structure udt_DaySum
        Public OPDate As String
        Public OrderAmt As Decimal
        Public Service As Decimal
        Public ItemFreeAmt As Decimal
        Public DOAmt As Decimal
        Public Discount As Decimal
        Public SalesNet As Decimal
        Public Tax As Decimal
        Public DeductAmt As Decimal
        Public PrePayAmt As Decimal
        Public NIAmt As Decimal
        Public NIAmt1 As Decimal
        Public NIAmt2 As Decimal
        Public NIAmt3 As Decimal
        Public CashOut As Decimal
        Public CheckAmt As Decimal
        Public CashAmt As Decimal
        Public PayAmt1 As Decimal
        Public PayAmt2 As Decimal
        Public PayAmt3 As Decimal
        Public PayAmt4 As Decimal
        Public PayAmtOther As Decimal
        Public CustTotal As Integer
        Public CheckCount As Integer
        Public TblCount As Integer
        Public UserID As String
        Public POSID As String
        Public StoreID As String
        Public Remark As String
    End Structure


End Class
