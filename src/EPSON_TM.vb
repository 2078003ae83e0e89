Option Strict Off
Option Explicit On

Imports System.Text

' ESC/POS command builders for Epson TM printers; each returns the bytes for EP_Put.
' Positions and sizes are in mm, converted at 8 dots per mm (203 dpi). Text is Big5.
Public Module EPSON_TM

    Private Const DOTS_PER_MM As Double = 8

    ''' <summary>QR code of psData (Big5): GS ( k model, cell size, error level, store, print.</summary>
    Public Function ESC_QRCode_CMD(ByVal pnModel As Integer, ByVal pnSize As Integer, ByVal pnEcc As Integer, ByVal psData As String) As Byte()
        ESC_QRCode_CMD = QRCode(pnModel, pnSize, pnEcc, Encoding.GetEncoding(950).GetBytes(psData & ""))
    End Function

    ''' <summary>The same with psData in UTF-8.</summary>
    Public Function ESC_QRCode_UTF8(ByVal pnModel As Integer, ByVal pnSize As Integer, ByVal pnEcc As Integer, ByVal psData As String) As Byte()
        ESC_QRCode_UTF8 = QRCode(pnModel, pnSize, pnEcc, Encoding.UTF8.GetBytes(psData & ""))
    End Function

    ''' <summary>GS ( L fn 69: print the NV graphic with key codes pnKc1, pnKc2 at scale pnX x pnY.</summary>
    Public Function GS_Open_Parenthesis_L_Fn69_CMD(ByVal pnKc1 As Integer, ByVal pnKc2 As Integer, ByVal pnX As Integer, ByVal pnY As Integer) As Byte()
        GS_Open_Parenthesis_L_Fn69_CMD = Cmd(29, "(", "L", 6, 0, 48, 69, pnKc1, pnKc2, pnX, pnY)
    End Function

    ''' <summary>
    ''' The NV graphic (key codes pnKc1, pnKc2, scale pnX x pnY) at pdY_mm, pdX_mm in page mode.
    ''' The last three arguments (0, 0, 8 at the only call) change nothing here.
    ''' </summary>
    Public Function Print_NV_Data(ByVal pdY_mm As Double, ByVal pdX_mm As Double, ByVal pnKc1 As Integer, ByVal pnKc2 As Integer, ByVal pnX As Integer, ByVal pnY As Integer, ByVal pn7 As Integer, ByVal pn8 As Integer, ByVal pn9 As Integer) As Byte()
        Print_NV_Data = Cmd(ESC_Locate_QR_CMD(pdY_mm, pdX_mm), GS_Open_Parenthesis_L_Fn69_CMD(pnKc1, pnKc2, pnX, pnY))
    End Function

    ''' <summary>
    ''' Text at pdY_mm, pdX_mm in page mode: GS ! size (pnWidthMul, pnHeightMul: 0 or 1 = normal,
    ''' 2 = double...), ESC E bold when pnBold is not 0. The 3rd and 7th arguments (always 0) change
    ''' nothing here.
    ''' </summary>
    Public Function ESC_Prn_CMD(ByVal pdY_mm As Double, ByVal pdX_mm As Double, ByVal pn3 As Integer, ByVal pnWidthMul As Integer, ByVal pnHeightMul As Integer, ByVal pnBold As Integer, ByVal pn7 As Integer, ByVal psText As String) As Byte()
        Dim liSize As Integer

        liSize = (Math.Max(Math.Min(pnWidthMul, 8), 1) - 1) * 16 + Math.Max(Math.Min(pnHeightMul, 8), 1) - 1
        ESC_Prn_CMD = Cmd(ESC_Locate_QR_CMD(pdY_mm, pdX_mm), 29, "!", liSize, 27, "E", IIf(pnBold <> 0, 1, 0), _
                          Encoding.GetEncoding(950).GetBytes(psText & ""), 29, "!", 0, 27, "E", 0)
    End Function

    ''' <summary>ESC L page mode, ESC T direction pnDir, ESC W print area pnWidth_mm x pdLength_mm.</summary>
    Public Function ESC_PageSet_CMD(ByVal pnWidth_mm As Double, ByVal pdLength_mm As Double, ByVal pnDir As Double) As Byte()
        ESC_PageSet_CMD = Cmd(27, "L", 27, "T", CInt(pnDir), 27, "W", 0, 0, 0, 0, Dots(pnWidth_mm), Dots(pdLength_mm))
    End Function

    ''' <summary>Page-mode position: GS $ vertical, ESC $ horizontal.</summary>
    Public Function ESC_Locate_QR_CMD(ByVal pdY_mm As Double, ByVal pdX_mm As Double) As Byte()
        ESC_Locate_QR_CMD = Cmd(29, "$", Dots(pdY_mm), 27, "$", Dots(pdX_mm))
    End Function

    Public Function ESC_Locate_Bar_CMD(ByVal pdY_mm As Double, ByVal pdX_mm As Double) As Byte()
        ESC_Locate_Bar_CMD = ESC_Locate_QR_CMD(pdY_mm, pdX_mm)
    End Function

    ''' <summary>
    ''' Barcode: GS H text position pnHri, GS f text font pnFont, GS h height, GS w module width,
    ''' GS k pnType (69 = CODE39) with its length.
    ''' </summary>
    Public Function ESC_Barcode_CMD(ByVal pnHri As Integer, ByVal pnFont As Integer, ByVal pnHeight As Integer, ByVal pnWidth As Integer, ByVal pnType As Integer, ByVal psData As String) As Byte()
        Dim lbData() As Byte = Encoding.ASCII.GetBytes(psData & "")

        ESC_Barcode_CMD = Cmd(29, "H", pnHri, 29, "f", pnFont, 29, "h", pnHeight, 29, "w", pnWidth, 29, "k", pnType, lbData.Length, lbData)
    End Function

    ''' <summary>GS V pnMode: 65/66 take the feed pnFeed (66 = feed and partial cut).</summary>
    Public Function ESC_CutPaper_CMD(ByVal pnMode As Integer, ByVal pnFeed As Integer) As Byte()
        If pnMode >= 65 Then
            ESC_CutPaper_CMD = Cmd(29, "V", pnMode, pnFeed)
        Else
            ESC_CutPaper_CMD = Cmd(29, "V", pnMode)
        End If
    End Function

    Private Function QRCode(ByVal pnModel As Integer, ByVal pnSize As Integer, ByVal pnEcc As Integer, ByVal pbData() As Byte) As Byte()
        Dim liLen As Integer = pbData.Length + 3

        QRCode = Cmd(29, "(", "k", 4, 0, 49, 65, pnModel, 0,
                     29, "(", "k", 3, 0, 49, 67, pnSize,
                     29, "(", "k", 3, 0, 49, 69, pnEcc,
                     29, "(", "k", liLen Mod 256, liLen \ 256, 49, 80, 48, pbData,
                     29, "(", "k", 3, 0, 49, 81, 48)
    End Function

    ' mm as a little-endian dot count (nL nH)
    Private Function Dots(ByVal pdMM As Double) As Byte()
        Dim liDots As Integer = CInt(pdMM * DOTS_PER_MM)

        Return New Byte() {liDots Mod 256, liDots \ 256}
    End Function

    ' Joins numbers (one byte each), one-letter strings (their code) and Byte() into one array.
    Private Function Cmd(ByVal ParamArray pvParts() As Object) As Byte()
        Dim loOut As New List(Of Byte)

        For Each lvPart As Object In pvParts
            If TypeOf lvPart Is Byte() Then
                loOut.AddRange(CType(lvPart, Byte()))
            ElseIf TypeOf lvPart Is String Then
                loOut.Add(AscW(CStr(lvPart)))
            Else
                loOut.Add(CByte(lvPart))
            End If
        Next
        Return loOut.ToArray()
    End Function

End Module
