' Prints through the form's shared vsp printer control and through raw ESC/POS byte strings.
' TestPrintU220 prints a fixed sample ticket on a given device to check it works. EP_SetSpace and
' EscSetSpace read the same AP7\KP registry spacing settings, build the same spacing commands and
' send them through two different bmBase output routines. Print_POESC loads an order header from
' PO_H and its lines from PO_I by order number, lays them out as a portrait document and prints
' it. Device, TableSep and DocName are properties of the one vsp control, so each routine sets the
' ones it relies on before printing.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VSPrinter8Lib
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False until EndDoc has finished; any runtime error jumps to ErrorPoint, is reported
    ''' through bmBase.ErrorProc, and leaves the result False.
    ''' </summary>
    Function TestPrintU220(pvKPortDevice As String, Optional pvQty As Integer = 1) As Object
        'U220印表機, 測試RS232來運作
        '@pvKPortDevice : KP出單機(KPPortDevc->ComX:,9600..)
        '@pvQty :張數

        Dim lvPName As Object
        Dim lvPrice As Object
        Dim lvStr As Object
        Dim lvTaste As Object
        Dim lvDevice As String
        Dim lvTDate As Object
        Dim MyKpPortDevice As Object
        Dim lvSerialNo As Object
        Dim lvTableA As String
        Dim lvQty As Object
        Dim lvPName2 As Object
        On Error GoTo ErrorPoint
        TestPrintU220 = False

        MyKpPortDevice = pvKPortDevice
        lvTDate = bmBase.FormatFS(Now, "HH:mm:ss")

        lvSerialNo = 99
        lvPName = bmBase._T("測試項目品名", "")
        lvPName2 = "-"
        lvQty = pvQty
        lvPrice = bmBase._T("價別", "")
        lvTaste = "口味備註"
        lvDevice = pvKPortDevice
        ' Preview is off, so the page goes straight to the device named by the caller rather than
        ' to a preview.
        vsp.Device = lvDevice
        vsp.Preview = False
        vsp.PhysicalPage = False    '不以A4連續紙印
        ' '|' separates cells and ';' ends a row; lvTableA and the row strings below are written
        ' in this syntax, and Print_POESC switches the shared control to '#' instead.
        vsp.TableSep = "|;"
        ' The quantity is formatted with the "0000" pattern, so with Format-style rules a quantity
        ' of 3 appears as 0003 in the job name.
        vsp.DocName = bmBase._T(".測試單號: ", "") & bmBase.FormatFS(lvQty, "0000")
        vsp.StartDoc()

        vsp.TextAlign = TextAlignSettings.taCenterBottom
        vsp.FontBold = False
        vsp.FontSize = 17
        vsp.CurrentX = 300
        ' The label is printed in the default colour, the device name in red, then black is
        ' restored for the rest of the ticket.
        vsp.CtlText = bmBase._T("出單機: ", "")
        vsp.TextColor = Color.Red
        vsp.CtlText = lvDevice & vbCrLf
        vsp.TextColor = Color.Black
        vsp.SpaceBefore = 50
        vsp.LineSpacing = 110
        vsp.FontBold = False
        vsp.FontSize = 10
        ' lvTDate already holds HH:mm:ss, so LeftFS(..., 5) keeps only hours and minutes, e.g.
        ' "14:05:33" gives "14:05", while the print time keeps its seconds.
        lvStr = bmBase._T(" 點單時間:", "") & bmBase.LeftFS(lvTDate, 5) & "      " & bmBase._T("印單時間:", "") & bmBase.FormatFS(Now, "HH:mm:ss")
        vsp.CtlText = lvStr & vbCrLf
        vsp.FontSize = 10
        vsp.FontName = "Arial"
        vsp.FontSize = 10
        lvStr = bmBase._T(" 服務員代號: ", "") & "DrataTec."
        vsp.Paragraph = lvStr

        vsp.FontBold = True
        vsp.FontSize = 18
        vsp.TextAlign = TextAlignSettings.taCenterBottom
        ' Two columns: 700 twips centred for the quantity and 3000 twips left-aligned for the
        ' name, 3700 in all, matching the separator lines drawn below.
        lvTableA = "^700|<3000;"
        vsp.TableBorder = TableBorderSettings.tbNone
        vsp.PenColor = Color.Red
        ' Red rule from mvXLT across the 3700-twip table width at the current vertical position; a
        ' matching rule closes the item block.
        vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + 3700, vsp.CurrentY)
        vsp.TextColor = Color.Black
        lvStr = lvQty & "|" & lvPName & ";"
        vsp.AddTable(lvTableA, "", lvStr)
        vsp.TextColor = Color.Red
        ' The empty first cell keeps the taste note under the name column instead of the quantity
        ' column.
        lvStr = "|" & lvTaste & ";"
        vsp.AddTable(lvTableA, "", lvStr)
        vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + 3700, vsp.CurrentY)

        vsp.FontBold = False
        vsp.TextColor = Color.Red
        vsp.FontSize = 10
        ' The same label is sent twice, first red and then black, with no line break between; the
        ' empty Paragraph after them ends the line.
        lvStr = "          [服務員] "
        vsp.CtlText = lvStr
        vsp.TextColor = Color.Black
        vsp.CtlText = lvStr
        vsp.Paragraph = ""
        ' A single "C" is written in the font named "control", then Arial is restored before the
        ' document is closed.
        vsp.FontName = "control"
        vsp.CtlText = "C"
        vsp.FontName = "Arial"
        vsp.FontSize = 10
        vsp.EndDoc()
        ' DocName is set back to the program name so later jobs on the shared control do not carry
        ' the test job name.
        vsp.DocName = App.EXEName
        TestPrintU220 = True

ExitPoint:
        On Error Resume Next
        Exit Function

ErrorPoint:
        bmBase.ErrorProc("TestPrintU220")
        Resume ExitPoint
        Resume Next
    End Function

    ''' <summary>
    ''' Builds ESC/POS spacing commands and sends each through bmBase.EP_Put with the printer name
    ''' and handle; EscSetSpace applies the same rules through a different output call, so defaults
    ''' changed here should be changed there too.
    ''' </summary>
    Public Sub EP_SetSpace(pvPrinter As String, piPtr As IntPtr)

        '設定字串距離(@piPtr← 印表機位置)

        Dim iSpaceC, iSpaceL As Integer
        Dim s As String
        Dim lvSpace As String
        Dim Tstr As String
        Dim iPtr As IntPtr
        On Error GoTo ErrorPoint
        s = ""
        lvSpace = ""
        iPtr = piPtr
        '1/6"
        Tstr = GetSetting("AP7", "KP", "EscP_SpaceL", "")
        iSpaceL = bmBase.ValFS(Tstr)
        If iSpaceL = 0 Then iSpaceL = 70
        If iSpaceL > 0 Then
            lvSpace = Chr(27) & "3" & Chr(iSpaceL)
            bmBase.EP_Put(pvPrinter, iPtr, lvSpace)
        End If

        Tstr = GetSetting("AP7", "KP", "EscP_SpaceC", "")
        iSpaceC = bmBase.ValFS(Tstr)
        ' Character spacing defaults to 1; the one value drives both FS 'S' 0 n (left 0, right n
        ' for double-byte characters) and ESC SP n (right spacing for single-byte characters).
        If iSpaceC = 0 Then iSpaceC = 1
        If iSpaceC > 0 Then
            lvSpace = Chr(28) & "S" & Chr(0) & Chr(iSpaceC)
            bmBase.EP_Put(pvPrinter, iPtr, lvSpace)
            lvSpace = Chr(27) & " " & Chr(iSpaceC)
            bmBase.EP_Put(pvPrinter, iPtr, lvSpace)
        End If

ExitPoint:
        On Error Resume Next
        Exit Sub

ErrorPoint:
        ' Errors are only logged through ErrorSave; as a Sub, it gives the caller no sign that
        ' spacing was not sent.
        bmBase.ErrorSave("EP_SetSpace", "")
        Resume ExitPoint
        Resume Next
    End Sub

    Public Sub EscSetSpace(piPtr As IntPtr)
        '設定字串距離(@piPtr← 印表機位置)

        Dim iSpaceC, iSpaceL As Integer
        Dim s As String
        Dim lvSpace As String
        Dim Tstr As String
        Dim iPtr As IntPtr
        On Error GoTo ErrorPoint
        s = ""
        lvSpace = ""
        iPtr = piPtr
        '1/6"
        Tstr = GetSetting("AP7", "KP", "EscP_SpaceL", "")
        iSpaceL = bmBase.ValFS(Tstr)
        If iSpaceL = 0 Then iSpaceL = 70
        If iSpaceL > 0 Then
            lvSpace = Chr(27) & "3" & Chr(iSpaceL)
            bmBase.EscP_Text(iPtr, lvSpace)
        End If

        Tstr = GetSetting("AP7", "KP", "EscP_SpaceC", "")
        iSpaceC = bmBase.ValFS(Tstr)
        If iSpaceC = 0 Then iSpaceC = 1
        If iSpaceC > 0 Then
            lvSpace = Chr(28) & "S" & Chr(0) & Chr(iSpaceC)
            bmBase.EscP_Text(iPtr, lvSpace)
            lvSpace = Chr(27) & " " & Chr(iSpaceC)
            bmBase.EscP_Text(iPtr, lvSpace)
        End If

ExitPoint:
        On Error Resume Next
        Exit Sub

ErrorPoint:
        bmBase.ErrorSave("EscSetSpace", "")
        Resume ExitPoint
        Resume Next
    End Sub
    ''' <summary>
    ''' Returns True only after PrintDoc; returns False when the order header is missing (logged
    ''' through WriteAPLog) or when any error reaches ErrorPoint.
    ''' </summary>
    Function Print_POESC(psOrderNo As String, Optional psType As String = "", Optional psPrinter As String = "") As Object
        '採購單
        '@psType :單別
        '@psPrinter :列印指定印表機名稱
        Dim lvLineA As String
        Dim lvTableI As String
        Dim lvInvHead2 As String
        Dim lvInvHead3 As String
        Dim ArrRemark As Object
        Dim lvCustAddr As String
        Dim j As Integer
        Dim lvItem As String
        Dim lvRs As FitsRS
        Dim lvRsI As FitsRS
        Dim lvPriceCap As String
        Dim lvItemName As String
        Dim lvGLRemark As String
        Dim lvPrintLine As String
        Dim lvPrinter As String
        Dim X As String
        Dim Y As String
        Dim lvGLRemark1 As String
        Dim lvListHead As String
        Dim lvSendDate As String
        Dim lvLine As String
        Dim lvCustName As String
        Dim lvTel As String
        Dim lvMsg As String
        On Error GoTo ErrorPoint
        Print_POESC = False

        '------------
        lvInvHead2 = ""
        lvInvHead3 = ""

        ' A failed parameter lookup leaves the heading empty; the second heading line then falls
        ' back to the store ID.
        If bmADODB.GetParamValue("InvHead2", lvInvHead2, Nothing) = False Then lvInvHead2 = ""
        If bmADODB.GetParamValue("InvHead3", lvInvHead3, Nothing) = False Then lvInvHead3 = ""

        If lvInvHead2 = "" Then lvInvHead2 = bmBK3.gStoreID
        '-----------
        lvGLRemark = ""
        lvGLRemark1 = ""
        ' The BHQ0601Remark parameter becomes a bracketed footer printed after the item table.
        If bmADODB.GetParamValue("BHQ0601Remark", lvGLRemark, Nothing) = False Then lvGLRemark = ""
        If lvGLRemark <> "" Then lvGLRemark1 = lvGLRemark

        lvListHead = ""
        lvSendDate = ""

        ' An explicit printer name wins over the CPrinter registry setting, and either one is
        ' applied only if installed; otherwise vsp keeps whatever Device it already had.
        If psPrinter = "" Then
            lvPrinter = GetSetting("AP7", "KP", "CPrinter", "")
        Else
            lvPrinter = psPrinter
        End If

        If IsPrinterInstalled(lvPrinter) Then vsp.Device = lvPrinter

        lvLine = ""

        bmADODB.vSQL = "Select * From PO_H "
        bmADODB.vSQL = bmADODB.vSQL & " Where orderno = " & bmBase.QuotStr(psOrderNo, False)
        lvRs = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
        ' Leaving before StartDoc means no empty document is started or printed for an unknown
        ' order.
        If lvRs.EOF Then
            lvMsg = bmBase._T("查不到訂單資料:" & psOrderNo, "")
            bmADODB.WriteAPLog(App.EXEName, "Print_PO", lvMsg, Nothing)
            Exit Function
        End If

        With vsp
            ' The shared control may still hold "|;" from TestPrintU220, so the '#' separator is
            ' set again before any table string is used.
            .TableSep = "#;"
            .Orientation = OrientationSettings.orPortrait
            .StartDoc()

            .TextAlign = TextAlignSettings.taJustBottom
            .FontSize = 16
            .FontBold = True
            .Paragraph = bmBase.gCustName
            ' A psType equal to the translated shipping-note title prints that title alone; any
            ' other value prints the customer-order title followed by psType itself, which may be
            ' blank.
            If psType = bmBase._T("出貨單", "") Then
                lvPrintLine = bmBase._T("出貨單", "")
                .Paragraph = lvPrintLine

                .FontBold = False
                .TextAlign = TextAlignSettings.taCenterBottom
                .FontSize = 12
            Else
                lvPrintLine = bmBase._T("客戶訂單", "")
                .Paragraph = lvPrintLine

                .FontBold = False
                .TextAlign = TextAlignSettings.taCenterBottom
                .FontSize = 12
                .Paragraph = psType
            End If
            .FontBold = True
            .MarginLeft = 350
            .LineSpacing = 110
            .SpaceBefore = 60

            .FontSize = 11
            .FontBold = False
            .TextAlign = TextAlignSettings.taCenterBottom
            If lvInvHead2 <> "" Then .Paragraph = lvInvHead2
            If lvInvHead3 <> "" Then
                lvPrintLine = bmBase._T("電話:", "") & lvInvHead3
                .Paragraph = lvPrintLine
            End If

            .CurrentY += 200
            ' Appending "" turns a Null field into an empty string so the concatenation cannot
            ' fail.
            lvPrintLine = bmBase._T("訂單編號:", "") & lvRs("OrderNo") & ""
            .Paragraph = lvPrintLine

            lvPrintLine = bmBase._T("訂貨日期:", "") & lvRs("OrderDate") & ""
            .Paragraph = lvPrintLine

            lvPrintLine = bmBase._T("交貨日期:", "") & lvRs("ShipDate") & ""
            .Paragraph = lvPrintLine
            lvPrintLine = "交貨時間:" & lvRs("ShipTime") & ""
            .Paragraph = lvPrintLine

            lvPrintLine = bmBase._T("取貨方式:", "") & lvRs("ShipTerm") & ""
            .Paragraph = lvPrintLine

            .CurrentY += 150
            lvPrintLine = bmBase._T("客戶姓名:", "") & lvRs("CustName") & ""
            .Paragraph = lvPrintLine

            ' lvTel is reused for several optional fields, and each one is printed only when it is
            ' not empty.
            lvTel = lvRs("Tel1") & ""
            If lvTel <> "" Then
                lvPrintLine = bmBase._T("電話: ", "") & lvTel
                .Paragraph = lvPrintLine
            End If

            lvTel = lvRs("Tel2") & ""
            If lvTel <> "" Then
                lvPrintLine = bmBase._T("手機: ", "") & lvTel
                .Paragraph = lvPrintLine
            End If

            .CurrentY += 150
            lvCustName = lvRs("ShipCustName") & ""
            If lvCustName <> "" Then
                lvPrintLine = bmBase._T("收貨人:", "") & lvCustName
                .Paragraph = lvPrintLine
            End If
            lvCustAddr = lvRs("ShipAddr") & ""
            If lvCustAddr <> "" Then
                lvPrintLine = bmBase._T("收貨地址:", "") & lvCustAddr
                .Paragraph = lvPrintLine
            End If

            lvTel = lvRs("ShipTel1") & ""
            If lvTel <> "" Then
                lvPrintLine = bmBase._T("收貨人電話: ", "") & lvTel
                .Paragraph = lvPrintLine
            End If

            lvTel = lvRs("ShipTel2") & ""
            If lvTel <> "" Then
                lvPrintLine = bmBase._T("收貨人手機: ", "") & lvTel
                .Paragraph = lvPrintLine
            End If

            lvTel = lvRs("PayType") & ""
            If lvTel <> "" Then
                lvPrintLine = bmBase._T("付款別: ", "") & lvTel
                .Paragraph = lvPrintLine
            End If

            lvTel = lvRs("InvType") & ""
            If lvTel <> "" Then
                lvPrintLine = bmBase._T("發票別:", "") & lvTel
                .Paragraph = lvPrintLine
            End If

            .CurrentY += 150
            lvPrintLine = bmBase._T("訂金:", "") & bmBase.FormatFS(lvRs("PayedAmt") & "", bmBase.gAmtFmt)
            .Paragraph = lvPrintLine

            lvPrintLine = bmBase._T("金額:", "") & bmBase.FormatFS(lvRs("Amt") & "", bmBase.gAmtFmt)
            .Paragraph = lvPrintLine

            lvPrintLine = bmBase._T("備註:", "") & lvRs("Remark") & ""
            .Paragraph = lvPrintLine

            .MarginLeft = 300
            .FontSize = 10
            .TableBorder = TableBorderSettings.tbAll
            ' Four columns: name left 1500 twips, unit price right 700, quantity centred 650,
            ' remark left 800.
            lvLineA = "<1500#>700#^650#<800;"
            lvTableI = bmBase._T("品名#單價#數量#備註;", "")
            .CurrentY += 200
            lvPrintLine = ""
            .TextAlign = TextAlignSettings.taJustBottom
            .TableSep = "#;"
            .AddTable(lvLineA, "", lvTableI, "", Color.Yellow, False)   '做出標題
            bmADODB.vSQL = "Select * From PO_I Where orderno = " & bmBase.QuotStr(psOrderNo, False)
            bmADODB.vSQL = bmADODB.vSQL & " Order By ListNo "
            lvRsI = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
            Do While lvRsI.EOF = False
                lvItem = ""

                lvItemName = lvRsI("ItemName") & ""
                lvCustAddr = lvRsI("Remark") & ""
                lvPriceCap = lvRsI("PriceCap") & ""
                ' The price caption is joined to the name with "-", e.g. "Cake" and "Large" give
                ' "Cake-Large".
                If lvPriceCap <> "" Then
                    lvTel = lvItemName & "-" & lvPriceCap
                Else
                    lvTel = lvItemName
                End If
                X = lvCustAddr

                ' The remark is split on "/": parts whose first letter uppercases to A–Z go to
                ' lvItem, the rest to lvCustAddr, and empty parts are dropped, e.g. "a1/Less
                ' ice//B2" gives lvItem "a1/B2"; the row still prints X, the remark as stored.
                If lvCustAddr <> "" Then
                    ArrRemark = Split(lvCustAddr, "/")
                    lvCustAddr = ""
                    For j = LBound(ArrRemark) To UBound(ArrRemark)
                        Y = ArrRemark(j)
                        If Y = "" Then GoTo ContinueFor
                        lvLine = UCase(Mid(Y, 1, 1))
                        If lvLine >= "A" And lvLine <= "Z" Then
                            lvItem = lvItem & "/" & Y
                        Else
                            lvCustAddr = lvCustAddr & "/" & Y
                        End If
ContinueFor:
                    Next j
                    ' Each piece was added with a leading "/", so the first character is removed.
                    If lvCustAddr <> "" Then lvCustAddr = Mid(lvCustAddr, 2)
                    If lvItem <> "" Then lvItem = Mid(lvItem, 2)
                End If

                ' Row cells are joined with '#' and ended with ';', e.g. "Cake-Large#120#2#a1/Less
                ' ice;".
                lvLine = ""
                lvLine = lvLine & lvTel & "#"
                lvLine = lvLine & lvRsI("Price") & "#"
                lvLine = lvLine & lvRsI("Qty") & "#"
                lvLine = lvLine & X & ";"

                .AddTable(lvLineA, lvTableI, lvLine, "", "", True)
                lvRsI.MoveNext()
            Loop

            If lvGLRemark1 <> "" Then
                .FontSize = 12
                .Paragraph = "[" & lvGLRemark1 & "]"
            End If

            .EndDoc()
            ' EndDoc closes the layout and PrintDoc then sends it to whatever vsp.Device holds.
            .PrintDoc()
        End With
        Print_POESC = True


ExitPoint:
        On Error Resume Next


        Exit Function

ErrorPoint:
        bmBase.ErrorProc("Print_POESC")
        Resume ExitPoint
        Resume Next


    End Function
End Class
