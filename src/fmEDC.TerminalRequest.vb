' Builds a fixed-layout request record for a payment terminal from an amount, picks the request
' and response file paths by terminal type, and writes the record to the request file.
' WriteEDCData first deletes both exchange files, then reads the store number from the saved
' settings. It builds the record in one Select Case branch per terminal type and writes it with
' WriteStr or WriteText, depending on the type. The inputs and the record are logged through
' WriteLog, and errors are reported through ErrorProc. The result is True only when a record was
' built and written; an unknown type or an error returns False.
Partial Public Class fmEDC
    Inherits Form

    ''' <summary>
    ''' Every branch puts pvAmt into a 10-character zero-filled field, and most then append "00".
    ''' With the left zero padding the 精誠80 notes describe, "1500" becomes "000000150000". Only 遠百AS
    ''' uses pvHGCardNo, and only 玉山_SE uses pvApprCode. The Boolean result is returned inside an
    ''' Object.
    ''' </summary>
    Private Function WriteEDCData(ByVal pvEDCType As String, ByVal pvAmt As String _
                                , Optional ByVal pvHGCardNo As String = "", Optional ByVal pvApprCode As String = "") As Object
        ' Kill raises an error when the file does not exist. Resuming past that error lets the two
        ' deletions go on when there is no file left from an earlier exchange.
        On Error Resume Next

        Dim lsFile As String, lsFileOut As String

        ' Only the file paths are chosen here. The record layout is chosen separately below, so a
        ' type can have a path branch here without a layout branch, or the reverse. 聯信VF18 and
        ' 精誠80 use fixed folders; the others are built on msECR_PATH.
        If pvEDCType = "聯信VF18" Then
            lsFile = "C:\ECR400\in400.dat"
            lsFileOut = "C:\ECR400\Out400.dat"
        ElseIf pvEDCType = "合庫UK" Then
            lsFile = msECR_PATH & "InData.dat"
            lsFileOut = msECR_PATH & "OutData.dat"
        ElseIf pvEDCType = "合庫600" Then
            lsFile = msECR_PATH & "InData.dat"
            lsFileOut = msECR_PATH & "OutData.dat"
        ElseIf pvEDCType = "聯邦VTI" Then
            lsFile = msECR_PATH & "In.dat"
            lsFileOut = msECR_PATH & "Out.dat"
        ElseIf pvEDCType = "聯信400" Then
            lsFile = msECR_PATH & "InData.dat"
            lsFileOut = msECR_PATH & "OutData.dat"
        ElseIf pvEDCType = "第一S920" Then
            lsFile = msECR_PATH & "InData.dat"
            lsFileOut = msECR_PATH & "OutData.dat"
        ElseIf pvEDCType = "NEXSYS" Then
            lsFile = msECR_PATH & "InData.dat"
            lsFileOut = msECR_PATH & "OutData.dat"
        ElseIf pvEDCType = "中信S200" Then
            lsFile = msECR_PATH & "ecr_in.dat"
            lsFileOut = msECR_PATH & "ecr_out.dat"
        ElseIf pvEDCType = "精誠80" Then
            lsFile = "C:\ECR\ecr_in.dat"
            lsFileOut = "C:\ECR\ecr_out.dat"
        Else
            ' Every type not named above, including the 400-style and VF layouts, exchanges
            ' through In.dat and Out.dat under msECR_PATH.
            lsFile = msECR_PATH & "In.dat"
            lsFileOut = msECR_PATH & "Out.dat"
        End If
        ' Both files are removed before the type is checked, so an unrecognised type still leaves
        ' no request or response file behind, even though the function returns False.
        Kill(lsFile)
        Kill(lsFileOut)

        ' From here on any error jumps to ErrHand, which reports it and returns the False set just
        ' below.
        On Error GoTo ErrHand

        Dim lsStr, lsStoreNo, lsApprCode, liRet
        WriteEDCData = False
        ' Read from the application settings under BK3/IP. A missing entry yields "", which the
        ' FixLenLeft calls turn into a store field of the stated width.
        lsStoreNo = GetSetting("BK3", "IP", "StoreNo", "")
        ' Trimmed so that an approval code made only of spaces counts as empty, and 玉山_SE then
        ' takes its plain sale branch.
        lsApprCode = Trim(pvApprCode)


        ' Each branch joins fixed-width fields. When the padding helpers fill exactly their stated
        ' widths, the lengths add up to fixed totals; here 2+2+29+12+355 = 400 characters.
        ' Changing any field width moves every later field in the terminal's layout.
        Select Case pvEDCType
            Case "中信400"
                lsStr = "01"
                lsStr = lsStr & "01"
                lsStr = lsStr & Space(29)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & Space(355)

            ' Unlike the neighbouring branches, no "00" follows the amount and the gap before it
            ' is 25, not 29. The record is 2+2+25+10+361 = 400 characters.
            Case "聯邦400"
                lsStr = "01"
                lsStr = lsStr & "  "
                lsStr = lsStr & Space(25)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10)
                lsStr = lsStr & Space(361)

            Case "永豐400"
                lsStr = "01"
                lsStr = lsStr & "  "
                lsStr = lsStr & Space(29)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & Space(355)

            Case "台新400"
                lsStr = "01"
                lsStr = lsStr & "03"
                lsStr = lsStr & Space(29)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & Space(355)

            Case "第一400"
                lsStr = "01"
                lsStr = lsStr & "02"
                lsStr = lsStr & Space(29)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & Space(355)

            Case "第一S920"
                lsStr = "01"
                lsStr = lsStr & Space(31)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & Space(355)

            ' Same opening as the 400-character layouts but padded with 955 spaces, giving
            ' 2+2+29+12+955 = 1000 characters.
            Case "合庫UK"
                lsStr = "01"
                lsStr = lsStr & "02"
                lsStr = lsStr & Space(29)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & Space(955)

            ' 2+2+29+12+555 = 600 characters.
            Case "合庫600"
                lsStr = "01"
                lsStr = lsStr & "  "
                lsStr = lsStr & Space(29)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & Space(555)

            ' Sends only the message type and the 12-digit amount, 14 characters in all, with no
            ' padding.
            Case "經貿2016"
                lsStr = "01"
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"

            ' 4+29+12+99 = 144 characters. The GP, VF and AS layouts below also total 144, but
            ' some of them fill with "0" characters instead of spaces.
            Case "NEXSYS"
                lsStr = "0103"
                lsStr = lsStr & Space(29)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & Space(99)

            Case "經貿GP", "上海GP"
                lsStr = "0100"
                lsStr = lsStr & StrDup(29, "0")
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(99, "0")

            Case "合庫VF"
                lsStr = "0103"
                lsStr = lsStr & StrDup(29, "0")
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(99, "0")

            Case "玉山VF"
                lsStr = "0100"
                lsStr = lsStr & StrDup(29, "0")
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(202, "0")

            ' The store number is left-aligned in 16 positions after 69 zero characters, for
            ' 4+29+12+69+16+14 = 144 characters in all.
            Case "永豐VF"
                lsStr = "0102"
                lsStr = lsStr & StrDup(29, "0")
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(69, "0")
                lsStr = lsStr & FixLenLeft(lsStoreNo, 16)
                lsStr = lsStr & Space(14)

            Case "中信VF", "中信AS"
                lsStr = "0101"
                lsStr = lsStr & StrDup(29, "0")
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(69, "0")
                lsStr = lsStr & FixLenLeft(lsStoreNo, 16)
                lsStr = lsStr & Space(14)

            ' Same layout as 中信200, except the 16-position store field is filled from an empty
            ' string rather than the store number. Both records are 200 characters.
            Case "中信S200"
                lsStr = "0101"
                lsStr = lsStr & Space(29)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & Space(69)
                lsStr = lsStr & FixLenLeft("", 16)
                lsStr = lsStr & Space(14)
                lsStr = lsStr & Space(56)

            Case "中信200"
                lsStr = "0101"
                lsStr = lsStr & Space(29)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & Space(69)
                lsStr = lsStr & FixLenLeft(lsStoreNo, 16)
                lsStr = lsStr & Space(14)
                lsStr = lsStr & Space(56)

            Case "永豐AS"
                lsStr = "01"
                lsStr = lsStr & "  "
                lsStr = lsStr & Space(29)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & Space(69)
                lsStr = lsStr & FixLenLeft(lsStoreNo, 16)
                lsStr = lsStr & Space(14)

            ' Pads the amount with FixLenRight rather than the zero-filling helper. Only the first
            ' 8 characters of the store number are used, and the card number goes in a 16-position
            ' field: 4+29+12+54+8+77+16+52 = 252 characters.
            Case "遠百AS"
                lsStr = "0101"
                lsStr = lsStr & Space(29)
                lsStr = lsStr & FixLenRight(pvAmt, 10) & "00"
                lsStr = lsStr & Space(54)
                lsStr = lsStr & FixLenLeft(Mid(lsStoreNo, 1, 8), 8)
                lsStr = lsStr & Space(77)
                lsStr = lsStr & FixLenLeft(pvHGCardNo, 16)
                lsStr = lsStr & Space(52)


            Case "聯信VF"
                lsStr = "0103"
                lsStr = lsStr & StrDup(29, "0")
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(69, "0")
                lsStr = lsStr & FixLenLeft(lsStoreNo, 18)
                lsStr = lsStr & StrDup(12, "0")

            ' Starts with "60" instead of "01" and places "01" after 12+85 zero characters, for
            ' 272 characters in all.
            Case "聯信AL"
                lsStr = "60"
                lsStr = lsStr & "00"
                lsStr = lsStr & StrDup(29, "0")
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(12, "0")
                lsStr = lsStr & StrDup(85, "0")
                lsStr = lsStr & "01"
                lsStr = lsStr & StrDup(128, "0")

            Case "永旺AEON"
                lsStr = "01"
                lsStr = lsStr & "00"
                lsStr = lsStr & StrDup(29, "0")
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(12, "0")
                lsStr = lsStr & StrDup(57, "0")
                lsStr = lsStr & Space(30)

            Case "玉山_SE"
                ' With an approval code the message type becomes "02", and the code takes the
                ' first 6 of the 57 zero positions the plain sale uses, so both branches are 144
                ' characters. For example, code "A1" is left-aligned in 6 positions and followed
                ' by 51 zeros.
                If lsApprCode <> "" Then
                    lsStr = "02"
                    lsStr = lsStr & "01"
                    lsStr = lsStr & StrDup(29, "0")
                    lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                    lsStr = lsStr & StrDup(12, "0")
                    lsStr = lsStr & FixLenLeft(lsApprCode, 6)
                    lsStr = lsStr & StrDup(51, "0")
                    lsStr = lsStr & StrDup(30, "0")
                Else
                    lsStr = "01"
                    lsStr = lsStr & "01"
                    lsStr = lsStr & StrDup(29, "0")
                    lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                    lsStr = lsStr & StrDup(12, "0")
                    lsStr = lsStr & StrDup(57, "0")
                    lsStr = lsStr & StrDup(30, "0")
                End If
            Case "國泰世華"
                lsStr = "01"
                lsStr = lsStr & "03"
                lsStr = lsStr & StrDup(29, "0")
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(12, "0")
                lsStr = lsStr & StrDup(57, "0")
                lsStr = lsStr & Space(30)

            Case "國泰世華600"
                Dim lsMMDDhhmmss
                lsMMDDhhmmss = bmBase.FormatFS(Now(), "MMDDhhmmss")

                ' The trailing comments give each field's width, and they add up to 600
                ' characters. Only the amount and the 20-position store number carry data.
                lsStr = "01"                  '訊息類別 2
                lsStr = lsStr & "03"            '交易類別 2
                lsStr = lsStr & Space(6)               '端末機代號 6
                lsStr = lsStr & Space(19)           ' 卡號 19
                lsStr = lsStr & Space(4)              ' 有效日期 4
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"    '交易金額 10+2
                lsStr = lsStr & Space(6)      '確認號碼 6
                lsStr = lsStr & Space(6)            '批次號碼 6
                lsStr = lsStr & Space(6)           '交易時間
                lsStr = lsStr & Space(4)              '查核碼 4
                lsStr = lsStr & Space(8)          '原交易序號 8
                lsStr = lsStr & Space(12)            '授權終端機代號 12
                lsStr = lsStr & Space(7)             '銀行代碼 7
                lsStr = lsStr & Space(2)              '發卡行別 2
                lsStr = lsStr & Space(8)        '交易授權日期 8
                lsStr = lsStr & Space(8)           '交易授權時間 8
                lsStr = lsStr & Space(10)             '保留欄位 10
                lsStr = lsStr & FixLenLeft(lsStoreNo, 20) '商店代號 20
                lsStr = lsStr & Space(2)            '傳票號碼 2
                lsStr = lsStr & Space(60)            '發卡行名稱 60
                lsStr = lsStr & Space(20)               '保留欄位 20
                lsStr = lsStr & Space(150)             '顯示訊息 150
                lsStr = lsStr & Space(2)          '交易訊息結束位置 2
                lsStr = lsStr & Space(25)       '保留欄位 25
                lsStr = lsStr & Space(14)           '原交易確認號碼 14
                lsStr = lsStr & Space(14)             '原交易批次號碼 14
                lsStr = lsStr & Space(3)            '原交易類別 3
                lsStr = lsStr & Space(1)            '原交易錯誤代碼 1
                lsStr = lsStr & Space(19)           '原交易卡號 19
                lsStr = lsStr & Space(10)             '保留欄位 10
                lsStr = lsStr & Space(10)       '保留欄位 10
                lsStr = lsStr & Space(10)       '保留欄位 10
                lsStr = lsStr & Space(10)           '保留欄位 10
                lsStr = lsStr & Space(10)           '保留欄位 10
                lsStr = lsStr & Space(16)            '商品條碼 16
                lsStr = lsStr & Space(10)        '筆數 10
                lsStr = lsStr & Space(72)            '保留欄位 72

            ' 2+31+12+555 = 600 characters.
            Case "雷門600"
                lsStr = "01"                  '訊息類別 2
                lsStr = lsStr & Space(31)               '保留欄位 31
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"    '金額 12
                lsStr = lsStr & Space(555)   ' 保留欄位

            ' Same layout as 聯信VF, with the store number in 18 positions: 4+29+12+69+18+12 = 144
            ' characters.
            Case "台新"
                Dim liMMDDhhmmss
                Dim lsHeader
                lsHeader = "          "
                lsStr = "01"                    '01.交易代號
                lsStr = lsStr & "00"          '02.交易金額
                lsStr = lsStr & StrDup(29, "0")
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(69, "0")
                lsStr = lsStr & FixLenLeft(lsStoreNo, 18)
                lsStr = lsStr & StrDup(12, "0")

            Case "精誠80"
                '0. 交易類別 (H) 1 = 信用卡 or 悠遊卡
                '1. 交易別　(H) 2　=11 : EDC POS 消費相關 (含.自動加油機)
                '2. 交易金額　10 (數字不足左邊補0)
                '3. 折抵金額　12 (0000059900)
                '4. 信用卡號　40
                '5. 信用卡有效期限　4
                '6. 確認碼 (授權碼) 6
                '7. 錯誤代碼
                '8. 錯誤訊息
                '9. 回應訊息
                '10.00 : 確認交易正常完成
                '11.99 : 確認交易異常
                '12.TimeStamp　10　(MMDDHHMMSS)
                lsStr = "1" & "011"
                ' The prefix "1"&"011" is 4 characters. With the fields that follow, the record is
                ' 4+12+12+10+10+18+2+12 = 80 characters, ending with the 10-character timestamp
                ' left-aligned in 12 positions.
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(12, " ")
                lsStr = lsStr & StrDup(10, "0")
                lsStr = lsStr & StrDup(10, " ")
                lsStr = lsStr & StrDup(18, " ")
                lsStr = lsStr & StrDup(2, " ")
                ' In .NET format strings, "HH" is the 24-hour hour (00-23), and "mm" here follows
                ' "HH", so it is minutes.
                lsStr = lsStr & FixLenLeft(Format(Now, "MMddHHmmss"), 12)


            ' 1+7+2+1+2+29+12+12+49+18+267 = 400 characters.
            Case "聯信400"              ' new EDC
                lsStr = "I"                     ' 處理結果(10)
                lsStr = lsStr & Space(7)
                lsStr = lsStr & "01"            ' 訊息類別(11-12)
                lsStr = lsStr & "0"
                lsStr = lsStr & "03"
                lsStr = lsStr & Space(29)       ' CRESET-21+CNOTHING-8  "CARD--------------------"
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(12, "0")  'TAC
                lsStr = lsStr & Space(49)     ' CAUTH+CDATE (9+6)
                lsStr = lsStr & FixLenLeft(lsStoreNo, 18)
                lsStr = lsStr & Space(267)      ' 未使用

            ' Starts with "I" plus 7 spaces in one literal and uses a 31-space gap. This keeps the
            ' amount at offset 42 and the total at 400, the same as the 聯信400 record.
            Case "聯信V1.8", "聯信VF18", "聯信V2.2"      ' new EDC
                lsStr = "I       "                     ' 處理結果(10)
                lsStr = lsStr & "01"	           ' 訊息類別(11-12)  [M]八九碼 = (SA4960 : 信用卡) or (SA4969 : 現金卡)  [Y]=>正常 [N]=>異常
                lsStr = lsStr & "N"              '八九碼 = (SA4960ON : 信機器EMV卡) or (SA4969ON : 機器EMV現金卡)  [Y]:電子式 [N]:非電子式
                lsStr = lsStr & Space(29 + 2)       ' CRESET-22+CNOTHING-8  "CARD--------------------"  CRESET[1] +CNOTHING[4]+ CBOOSTER[1] +CBOOSTER[8]+  12+9   +5+8+5+6+CTAC[12]
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"
                lsStr = lsStr & StrDup(12, "0")  'CTAC
                lsStr = lsStr & Space(49)     ' CAUTH+CDATE (9+6) CAUTH[9] +CDATE[6]+ CTIME[5] +CSTAN[8]+ CGROUPNO[5]+CINVNO[6]
                lsStr = lsStr & FixLenLeft(lsStoreNo, 18)    '保留欄(54+18)
                lsStr = lsStr & Space(267)      ' 未使用  CUID[12]+ CIP[12]+ CPORT[4]+ CZIP[3] +CTEL[1]+CADDR[16]+ CUSER[12]  = SA40(256)+ CSALE[12]+ CTTC[12] =  CAPPROVALCODE[12]=  5

            ' 2+12+2+2+2+2+4+2+20 = 48 characters. The length prefixes "04" and "20" match the
            ' widths of the timeout and timestamp fields that follow them.
            Case "聯邦VTI"             ' new EDC
                lsStr = "01"          '交易代號("01")  (2)
                lsStr = lsStr & FixLenRightWith0(pvAmt, 10) & "00"    ' 金額 (10+2)
                lsStr = lsStr & "00"    ' 稅額 (2)
                lsStr = lsStr & "00"   '小費 (2)
                lsStr = lsStr & "00"    ' 調節用欄位(0)(2)*回傳六個
                lsStr = lsStr & "04"    ' TimeOut-Len(2)
                lsStr = lsStr & "0001"  ' TimeOut(4)
                lsStr = lsStr & "20"       ' TimeStamp-Len(2)
                ' "HH" again gives a 24-hour hour. The 12-character timestamp is widened to 20 by
                ' FixLenRightWith0.
                lsStr = lsStr & FixLenRightWith0(Format(Now(), "yyMMddHHmmss"), 20)   ' Timestamp的資料格式為yyMMddhhmmss,如TimeStamp為070104101530代表時間為2007年 01月 04日 10時15分30秒

            ' Unknown types leave here without writing anything and return False.
            Case Else
                GoTo ErrExit
        End Select

        ' This choice is separate from the layout choice. The listed types go through WriteStr,
        ' and all others, including 聯信VF18, go through WriteText. Unknown types have already left
        ' above, so Case Else here only receives types that have a layout.
        Select Case pvEDCType
            Case "聯信VF18"
                Call WriteText(lsStr, lsFile, Nothing)
            Case "台新", "遠百AS", "永豐AS", "永豐VF", "經貿GP", "上海GP", "第一S920", "雷門600"
                Call WriteStr(lsStr, lsFile, Nothing)
            Case "NEXSYS", "中信S200", "合庫UK", "聯信400", "台新400", "永豐400", "聯邦400", "中信400", "合庫600", "精誠80"
                Call WriteStr(lsStr, lsFile, Nothing)
            Case Else
                Call WriteText(lsStr, lsFile, Nothing)
        End Select
        ' The log carries the type, the raw amount and the whole record as written.
        Call WriteLog(_T("EDC刷卡:", "") & "[" & pvEDCType & "]" & pvAmt & "=>" & lsStr)

        ' Reached only after the write call has returned without raising an error.
        WriteEDCData = True

' Shared exit for success, an unknown type and the error path. Errors raised while leaving are
' ignored.
ErrExit:
        On Error Resume Next
        Exit Function
' ErrorProc receives the function's name. Resume ErrExit then clears the error and returns the
' value already set, which is False unless the write had completed.
ErrHand:
        Call ErrorProc("fmEDC_WriteEDCData")
        Resume ErrExit

        Resume Next
    End Function

End Class
