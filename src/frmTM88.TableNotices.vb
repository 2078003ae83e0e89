' Prints two short slips through the form's vsp print control: a table-change notice, and a table
' reminder with the last-order and dining deadlines. Both set the target device, open a document,
' lay out centered paragraphs with stepped font sizes and vertical offsets, end with a timestamp
' line, then close the document. Any error jumps to ErrorProc with the procedure name and then
' returns.
Option Strict Off
Option Explicit On

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    Public Function PrintChgNote(ByVal pvPrinter As String, ByVal pvTblName As String, ByVal pvNewTblName As String, ByVal pvChgNote As String)

        '20170817, 由 frmKP PrintChgNote copy, 列印換桌通知
        '20171005 add 換到桌號資訊
        '20171026 add FontSize
        '20171026 add 若無設定讀響 (NoBell),  勾狀後,  不 噴鈴;  若以上 沒有設定一聲響 則 聲音要以 CPrinter来比較而己, 不然 CM62 會不能印停字 (pvPrinter_CMxx 機型 不能噴鈴音, XCMxx 在機內設定可以 噴鈴音)
        On Error GoTo ErrProc

        Dim blnNoBell As Object

        ' This stays False unless the whole layout and EndDoc finish; the error path leaves it
        ' False.
        PrintChgNote = False

        vsp.Device = pvPrinter
        vsp.StartDoc()
        vsp.SpaceBefore = 50
        vsp.LineSpacing = 110
        vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterBottom
        vsp.CurrentX = 500
        vsp.CurrentY = 300

        vsp.FontSize = 14

        vsp.Paragraph = "    " & _T("<換桌通知>", "")
        vsp.CurrentY = vsp.CurrentY + 50

        vsp.FontBold = True
        vsp.FontSize = 18
        vsp.Paragraph = " " & pvTblName & ""

        vsp.CurrentX = 500
        vsp.CurrentY = vsp.CurrentY + 100
        vsp.Paragraph = "   " & _T("轉到: ", "") & pvNewTblName

        vsp.FontSize = 13
        vsp.Paragraph = pvChgNote

        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 10
        vsp.FontBold = False
        vsp.Paragraph = "[" & FormatFS(Now, "yyyy-MM-dd HH:mm") & "]"

        vsp.Device = pvPrinter
        ' The bell is skipped when the NoBell setting is "Y" or the device is named exactly
        ' "CPrinter"; otherwise a "C" in the control font is written before EndDoc.
        If GetSetting("AP7", "KP", "NoBell", "") = "Y" Then
            blnNoBell = True
        Else
            If pvPrinter = "CPrinter" Then
                blnNoBell = True
            Else
                blnNoBell = False
            End If
        End If
        If blnNoBell = False Then
            vsp.FontName = "control"
            vsp.CtlText = "C"
            DoEvents()
        End If
        vsp.EndDoc()
        PrintChgNote = True
ExitProc:
        On Error Resume Next
        Exit Function
ErrProc:
        ErrorProc("PrintChgNote")
        GoTo ExitProc
        Resume Next
    End Function

    Public Sub PrintRemSlip(ByVal pvPrinter As String, ByVal pvTblName As String, ByVal pvMaxOrderTime As String, ByVal pvMaxDiningTime As String)

        '20130412, 由 PrintChgNote copy
        On Error GoTo ErrProc

        Dim lsRem As Object
        Dim sp As Object
        Dim i As Integer
        Dim strWidth As String

        ' If the PrintRemSlipRemark parameter can't be read, the remark is treated as empty and
        ' the remark block below is skipped.
        If FitsDB.goFC.GetParamValue("PrintRemSlipRemark", lsRem) = False Then
            lsRem = ""
        End If

        vsp.Device = pvPrinter
        vsp.StartDoc()
        vsp.FontBold = True
        vsp.SpaceBefore = 50
        vsp.LineSpacing = 110
        vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterBottom
        vsp.CurrentY = 150
        vsp.FontSize = 18
        vsp.Paragraph = "桌號:" & pvTblName

        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 14

        vsp.Paragraph = "最後點餐時間至" & pvMaxOrderTime & "為止"
        vsp.Paragraph = "用餐到" & pvMaxDiningTime & "為止"
        vsp.TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
        ' With "#;" the ";" separates rows, so each remark piece sent to AddTable becomes a row of
        ' a single left-aligned column 3600 wide.
        vsp.TableSep = "#;"
        strWidth = "<3600"

        If lsRem <> "" Then
            vsp.CurrentY = vsp.CurrentY + 150
            vsp.FontSize = 12
            ' For example, "Thanks/Come again" splits into two pieces, each added as its own table
            ' with a trailing ";"; a remark with no "/" is added as one table.
            If InStr(lsRem, "/") > 0 Then
                sp = Split(lsRem, "/")
                For i = LBound(sp) To UBound(sp)
                    vsp.AddTable(strWidth, "", sp(i) & ";")
                Next i
            Else
                vsp.AddTable(strWidth, "", lsRem)
            End If
        End If


        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 10
        vsp.FontBold = False
        vsp.Paragraph = "[" & FormatFS(Now, "yyyy-MM-dd HH:mm") & "]"

        vsp.EndDoc()

ExitProc:
        On Error Resume Next
        ' The sub returns no result, so the caller can't tell a failed print from a good one.
        Exit Sub
ErrProc:
        ErrorProc("PrintRemSlip")
        GoTo ExitProc
        Resume Next

    End Sub

End Class
