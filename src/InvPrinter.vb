' bmINVLib.InvPrinter (declared in BKInvoice.vb): the members its callers use besides the
' fields and print code held there.
Partial Public Module bmINVLib
    Partial Public Class InvPrinter
        Public InvE_D As String = ""            '參數 InvE_D
        Public InvE_PrintCardNo As String = ""  'Y=明細印卡號末四碼
        Public InvE_RemarkLine As String = ""   '明細的備註行
        Private msFileDate As String = ""       '證明聯印的開立時間, ""=現在

        'The print code (BKInvoice.vb) counts printer columns with Encoding.Default, which is the
        'ANSI code page Big5 on the Windows it was written for but UTF-8 under Mono.
        Private NotInheritable Class Encoding
            Public Shared ReadOnly [Default] As System.Text.Encoding = TextBig5()
            Public Shared ReadOnly UTF8 As System.Text.Encoding = System.Text.Encoding.UTF8
        End Class

        '電子發票證明聯 (T70E2); psFileDate = 發票開立時間
        Public Function PrintInv_T70E2(ByVal plsItems As List(Of String), ByVal pbReprint As Boolean, ByVal psFileDate As String) As Boolean
            msFileDate = psFileDate
            PrintInv_T70E2 = PrintInvE(plsItems, pbReprint)
            msFileDate = ""
        End Function

        '載具或捐贈的發票不印證明聯, 只印明細 (明細印出載具/捐贈碼)
        Public Function PrintInvCarrier(ByVal plsItems As List(Of String), ByVal psFileDate As String) As Boolean
            PrintInvCarrier = PrintInvEList2(plsItems, "", psFileDate)
        End Function

        '電子發票銷貨明細; psPrintTime = 列印時間 (""=現在), psFileDate = 開立時間 (""=發票日)
        Public Function PrintInvEList2(ByVal plsItems As List(Of String), ByVal psPrintTime As String, ByVal psFileDate As String) As Boolean
            On Error GoTo Err_Proc
            Dim lcFileps As String = InvPrintPort
            Dim liPrnPort As IntPtr
            Dim larItem() As String
            Dim lsData As String
            Dim lsTaxType As String
            Dim ldNTTotal As Decimal = 0
            Dim ldTax As Decimal
            Dim llOK As Boolean = False

            EP_Open(lcFileps, liPrnPort, 9600, 0)
            EP_Put(lcFileps, liPrnPort, New String(vbLf, Math.Max(piInvHeadSKip, 0)))
            EP_Line(lcFileps, liPrnPort, "          銷 貨 明 細 表")
            EP_Line(lcFileps, liPrnPort, "發票號碼:" & LeftFS(InvNO, 2) & "-" & Mid(InvNO, 3))
            EP_Line(lcFileps, liPrnPort, "開立時間:" & FormatFS(IIf(psFileDate = "", InvDate, psFileDate), "yyyy-MM-dd HH:mm:ss"))
            EP_Line(lcFileps, liPrnPort, "營業人統編:" & RightFS(Head1, 8))
            If BNo <> "" Then EP_Line(lcFileps, liPrnPort, "買方統編:" & BNo)
            EP_Line(lcFileps, liPrnPort, "櫃號:" & StoreID & "  機號:" & POSID)
            If CarrierCode <> "" Then EP_Line(lcFileps, liPrnPort, "載具:" & CarrierType & " " & CarrierCode)
            If LoveCode <> "" Then EP_Line(lcFileps, liPrnPort, "捐贈碼:" & LoveCode)
            lsData = "備註:" & InvE_RemarkLine
            If InvE_PrintCardNo = "Y" And LeftFS(Remark, 3) = "C/N" Then lsData &= "[C/N:XXXX-" & RightFS(Remark, 4) & "]"
            EP_Line(lcFileps, liPrnPort, lsData)
            EP_Line(lcFileps, liPrnPort, "--------------------------------")
            '品項: 品名:數量:單價:NT:金額
            For Each lsItem As String In plsItems
                larItem = Split(lsItem & "::::", ":")
                If Trim(larItem(3)) = "NT" Then
                    ldNTTotal += ValFS(larItem(4))
                    lsTaxType = "TN"
                Else
                    lsTaxType = "TX"
                End If
                lsData = "X" & larItem(1) & "  $" & larItem(4) & lsTaxType
                If LenB(larItem(0)) + Len(lsData) <= 32 Then
                    EP_Line(lcFileps, liPrnPort, larItem(0) & FixLenRight(lsData, 32 - LenB(larItem(0))))
                Else
                    EP_Line(lcFileps, liPrnPort, larItem(0))
                    EP_Line(lcFileps, liPrnPort, FixLenRight(lsData, 32))
                End If
            Next
            EP_Line(lcFileps, liPrnPort, "--------------------------------")
            If BNo <> "" Then
                ldTax = (InvAmt - ldNTTotal) - Int((InvAmt - ldNTTotal) / 1.05 + 0.5)
                EP_Line(lcFileps, liPrnPort, "銷售額" & FixLenRight("$" & (InvAmt - ldTax), 26))
                EP_Line(lcFileps, liPrnPort, "稅額" & FixLenRight("$" & ldTax, 28))
            End If
            EP_Line(lcFileps, liPrnPort, "總計" & FixLenRight("$" & InvAmt, 28))
            For Each lsData In New String() {InvE_UCardLine_1, InvE_UCardLine_2, InvE_UCardLine_3, InvE_UCardLine_4, InvE_UCardLine_5, BottomLine1, BottomLine2}
                If lsData <> "" Then EP_Line(lcFileps, liPrnPort, lsData)
            Next
            EP_Line(lcFileps, liPrnPort, "列印時間:" & FormatFS(IIf(psPrintTime = "", Now, psPrintTime), "yyyy-MM-dd HH:mm:ss"))
            EP_Put(lcFileps, liPrnPort, New String(vbLf, Math.Max(piInvTailJump, 0)))
            EP_Put(lcFileps, liPrnPort, ESC_CutPaper_CMD(66, 0))
            llOK = True
Exit_Proc:
            On Error Resume Next
            EP_Close(lcFileps, liPrnPort)
            PrintInvEList2 = llOK
            Exit Function
Err_Proc:
            ErrorProc("InvPrinter_PrintInvEList2")
            GoTo Exit_Proc
        End Function

        '營業人銷貨退回、進貨退出或折讓證明單 (T70E2)
        '品項: 品名:數量:未稅單價:稅額(免稅為NT):含稅金額; pbPrintOnly = 只印不存檔 (補印)
        Public Function PrintInvDisc_T70E2(ByVal plsItems As List(Of String), ByVal pbPrintOnly As Boolean) As Boolean
            On Error GoTo Err_Proc
            Dim lcFileps As String = InvPrintPort
            Dim liPrnPort As IntPtr
            Dim larItem() As String
            Dim ldPreTax As Decimal = 0
            Dim ldTax As Decimal = 0
            Dim ldAmt As Decimal = 0
            Dim llOK As Boolean = False

            EP_Open(lcFileps, liPrnPort, 9600, 0)
            EP_Put(lcFileps, liPrnPort, New String(vbLf, Math.Max(piInvHeadSKip, 0)))
            EP_Line(lcFileps, liPrnPort, "營業人銷貨退回、進貨退出或折讓")
            EP_Line(lcFileps, liPrnPort, "         證明單證明聯" & IIf(pbPrintOnly, " 補印", ""))
            EP_Line(lcFileps, liPrnPort, "日期:" & FormatFS(Now, "yyyy-MM-dd"))
            EP_Line(lcFileps, liPrnPort, "賣方統編:" & RightFS(Head1, 8))
            EP_Line(lcFileps, liPrnPort, "賣方名稱:" & Head0)
            EP_Line(lcFileps, liPrnPort, "發票開立日期:" & FormatFS(InvDate, "yyyy-MM-dd"))
            EP_Line(lcFileps, liPrnPort, "發票號碼:" & LeftFS(InvNO, 2) & "-" & Mid(InvNO, 3))
            If BNo <> "" Then EP_Line(lcFileps, liPrnPort, "買方統編:" & BNo)
            EP_Line(lcFileps, liPrnPort, "--------------------------------")
            For Each lsItem As String In plsItems
                larItem = Split(lsItem & "::::", ":")
                ldPreTax += ValFS(larItem(1)) * ValFS(larItem(2))
                ldTax += ValFS(larItem(3))
                ldAmt += ValFS(larItem(4))
                EP_Line(lcFileps, liPrnPort, larItem(0))
                EP_Line(lcFileps, liPrnPort, FixLenRight("X" & larItem(1) & "  $" & larItem(2) & "  稅:" & larItem(3) & "  $" & larItem(4), 32))
            Next
            EP_Line(lcFileps, liPrnPort, "--------------------------------")
            EP_Line(lcFileps, liPrnPort, "折讓金額(不含稅)" & FixLenRight("$" & ldPreTax, 16))
            EP_Line(lcFileps, liPrnPort, "營業稅額" & FixLenRight("$" & ldTax, 24))
            EP_Line(lcFileps, liPrnPort, "合計" & FixLenRight("$" & ldAmt, 28))
            EP_Line(lcFileps, liPrnPort, "")
            EP_Line(lcFileps, liPrnPort, "簽收人:")
            EP_Put(lcFileps, liPrnPort, New String(vbLf, Math.Max(piInvTailJump, 0)))
            EP_Put(lcFileps, liPrnPort, ESC_CutPaper_CMD(66, 0))
            llOK = True
Exit_Proc:
            On Error Resume Next
            EP_Close(lcFileps, liPrnPort)
            PrintInvDisc_T70E2 = llOK
            Exit Function
Err_Proc:
            ErrorProc("InvPrinter_PrintInvDisc_T70E2")
            GoTo Exit_Proc
        End Function
    End Class
End Module
