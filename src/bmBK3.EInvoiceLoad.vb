Imports System.IO

Partial Module bmBK3

    Public Function LoadBK3InvEFile(ByVal psFileName As String, ByRef piRecCount As Integer) As Boolean
        On Error GoTo ErrHandle

        LoadBK3InvEFile = True

        Dim vID As String
        Dim vItemCnt As Integer
        Dim vFileName As String, sFieldList As String, sValueList As String

        Dim vFS As StreamReader, vArray As Object
        Dim vFile2 As String, vLineCnt As Integer
        Dim vDtlItem As String, vMsg As String

        Dim i As Integer
        Dim sDateTime As String, pos As Integer

        vFileName = GetFileName(psFileName)
        sDateTime = Mid(vFileName, 5, 8)
        sDateTime = DateAddSep(sDateTime)
        vID = Mid(vFileName, 14)
        pos = InStr(1, vID, ".txt", CompareMethod.Text)
        If pos > 1 Then vID = Mid(vID, 1, pos - 1)

        vFS = New StreamReader(psFileName, System.Text.Encoding.Default)

        sFieldList = ""
        sValueList = ""

        vFile2 = "InvE"

        vItemCnt = 0
        Do While vFS.EndOfStream <> True
            If vItemCnt = 0 Then
                vDtlItem = vFS.ReadLine()
                vItemCnt = vItemCnt + 1
                If Len(vDtlItem) < 1 Then Exit Do

                vArray = Split(vDtlItem, ",")
                For i = 0 To UBound(vArray)
                    vArray(i) = FitsConnection.QuotName(vArray(i))
                    If i = 0 Then
                        sFieldList = vArray(0)
                    Else
                        sFieldList = sFieldList & "," & vArray(i)
                    End If
                Next

                vLineCnt = 0
            End If
            vDtlItem = vFS.ReadLine()
            If vDtlItem Is Nothing Then
                Exit Do
            Else
                vItemCnt = vItemCnt + 1
            End If
            vArray = Split(vDtlItem, ",")
            For i = 0 To UBound(vArray)
                If Len(vArray(i)) < 1 Then
                    vArray(i) = Nothing
                End If
                ' #text# marks a text value; every value goes to the server as a parameter.
                If LeftFS(vArray(i), 1) = "#" Then
                    vArray(i) = Mid(vArray(i), 2).TrimEnd("#"c)
                End If

                If i = 0 Then
                    sValueList = "@p0"
                Else
                    sValueList = sValueList & ",@p" & i
                End If
            Next

            vLineCnt = vLineCnt + 1

            vSQL = "INSERT INTO " & vFile2
            vSQL = vSQL & " ( " & sFieldList & " ) "
            vSQL = vSQL & " Values ( " & sValueList & " ) "

            goFC.Run(vSQL, 0, DirectCast(vArray, Object()))

        Loop
        piRecCount = vLineCnt
        LoadBK3InvEFile = True

ErrHandle1:
        On Error Resume Next
        If vFS IsNot Nothing Then vFS.Close()
        Exit Function

ErrHandle:
        vMsg = "LoadInvEfile_" & vFileName & "_ERR> Line: " & vItemCnt & ", Rec: " & vLineCnt
        ErrorProc(vMsg)
        piRecCount = vLineCnt
        LoadBK3InvEFile = False
        GoTo ErrHandle1
        Resume Next
    End Function

    Public Function RoundDiscAmt(ByVal pdAmt As Decimal, ByVal psDiscountRoundType As String) As Decimal
        On Error GoTo ErrHandle

        Dim liDiscAmt As Decimal

        RoundDiscAmt = pdAmt
        liDiscAmt = pdAmt
        If gAmtFmt = "#,##0" Then
            Select Case psDiscountRoundType
                Case "1" '無條件捨去
                    liDiscAmt = Int(liDiscAmt)
                Case "2" '無條件進位
                    If Int(liDiscAmt) < liDiscAmt Then
                        liDiscAmt = Int(liDiscAmt) + 1
                    End If
                Case Else '四捨五入
                    liDiscAmt = Int(liDiscAmt + 0.5)
            End Select
        ElseIf UCase(gAmtFmt) = "GENERAL NUMBER" Then
            Select Case psDiscountRoundType
                Case "1"
                    liDiscAmt = Int(liDiscAmt * 10) / 10
                Case "R"
                    liDiscAmt = Int(liDiscAmt + 0.5)
                Case Else
                    liDiscAmt = Int((liDiscAmt + 0.05) * 10) / 10
            End Select
        Else
            liDiscAmt = ValFS(FormatFS(liDiscAmt, gAmtFmt))
        End If

        RoundDiscAmt = liDiscAmt

ErrHandle1:
        On Error Resume Next
        Exit Function

ErrHandle:
        ErrorProc(gPOSID & "_" & "RoundDiscAmt")
        GoTo ErrHandle1
        Resume Next
    End Function

End Module
