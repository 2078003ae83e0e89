' Prints a card-payment signature slip on an ESC/POS receipt printer from one pipe-delimited
' record. The record is split into positional fields that fill labelled lines between reset,
' alignment, feed and cut commands; normal and error paths both end at ExitProc, which closes the
' port.
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only after the whole slip is sent; an open failure shows a message and a short
    ''' record is logged, both printing nothing.
    ''' </summary>
    Public Function PrintEDCSlip(ByVal psPrinter As String, ByVal psEDCPrintInfo As String)
        Dim nHandle As IntPtr
        Dim sSplit() As String
        Dim sCmd As String = ""
        Dim sPort As String

        On Error GoTo ErrProc
        PrintEDCSlip = False
        sPort = psPrinter
        ' Fills nHandle, which every later EP_Put and EP_Close uses with the same port.
        If EP_Open(sPort, nHandle, 9600, 0) = False Then
            Dim sMsg As String
            sMsg = _T("出單機連線錯誤", "") & ":" & sPort
            frmMsg.ShowMsg(sMsg, "", False)
        Else
            sSplit = Split(psEDCPrintInfo, "|")
            ' Eight fields are needed because index 7 holds the amount; "a|b|c|d|e|f|g" splits
            ' into seven and is only logged.
            If sSplit.Length < 8 Then
                WriteLog("PrintEDCSlip Error:" & psEDCPrintInfo)
            Else
                ' Resets the printer so earlier settings do not carry into this slip.
                sCmd = Chr(27) & "@" '誌頭機
                EP_Put(sPort, nHandle, sCmd)
                Pause(0.2)
                DoEvents()

                sCmd = Chr(27) & "a" & Chr(1)    '置中
                EP_Put(sPort, nHandle, sCmd)
                sCmd = "刷卡簽單資訊" & vbCrLf
                EP_Put(sPort, nHandle, sCmd)

                sCmd = Chr(27) & "a" & Chr(0)    '靠左
                EP_Put(sPort, nHandle, sCmd)

                sCmd = "==================================" & vbCrLf
                EP_Put(sPort, nHandle, sCmd)

                sCmd = "卡號:" & sSplit(0) & vbCrLf
                EP_Put(sPort, nHandle, sCmd)

                sCmd = "收單銀行名稱:" & sSplit(1) & vbCrLf
                EP_Put(sPort, nHandle, sCmd)

                sCmd = "卡別:" & sSplit(2) & "  金額:" & sSplit(7) & vbCrLf
                EP_Put(sPort, nHandle, sCmd)

                sCmd = "交易時間:" & sSplit(3) & vbCrLf
                EP_Put(sPort, nHandle, sCmd)

                sCmd = "授權碼:" & sSplit(4) & vbCrLf
                EP_Put(sPort, nHandle, sCmd)

                sCmd = "調閱編號:" & sSplit(5) & vbCrLf
                EP_Put(sPort, nHandle, sCmd)

                sCmd = "端末機代號:" & sSplit(6) & vbCrLf
                EP_Put(sPort, nHandle, sCmd)

                sCmd = "==================================" & vbCrLf
                EP_Put(sPort, nHandle, sCmd)

                ' Feeds four lines before the cut command.
                sCmd = Chr(27) & "d" & Chr(4)  '退紙Line
                EP_Put(sPort, nHandle, sCmd)

                sCmd = Chr(27) & "i" & Chr(1)   '鉗紙
                EP_Put(sPort, nHandle, sCmd)

                PrintEDCSlip = True
            End If
        End If
ExitProc:
        ' Lets EP_Close run even when the port never opened.
        On Error Resume Next
        EP_Close(sPort, nHandle)
        Exit Function
ErrProc:
        ErrorProc("PrintEDCSlip")
        GoTo ExitProc
        Resume Next
    End Function

End Class
