' Print-preview form holding a VSPrinter control, a hidden grid, a hidden logo picture and a
' bottom bar with a message label and exit button, plus routines that print small slips. PrintToGo
' lays out a take-out number ticket through the VSPrinter control on a named Windows printer
' device. EscMPO_QRCode and SCLink_PrintQRCode bypass that control and write raw command strings
' and QR code bytes to a printer port through EP_Open, EP_Put and EP_Close. Both raw routines open
' the port, send the same two-character sequence, print table text, a QR code and remark lines,
' send that sequence again, and then reach PROC_EXIT, where closing the port is attempted with
' errors ignored. Form-level fields such as mvXLT, mvWidth and mvSCLinkQRCode hold the layout and
' URL settings these routines read.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure the base form is disposed even if disposing the component
        ' container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTM88))
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.vsp = New AxVSPrinter8Lib.AxVSPrinter()
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.fgTmp = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.pnlBottom.SuspendLayout()
        CType(Me.vsp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgTmp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.pnlBottom.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlBottom.Controls.Add(Me.cmdExit)
        Me.pnlBottom.Controls.Add(Me.lblMsg)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 482)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(442, 40)
        Me.pnlBottom.TabIndex = 2
        '
        'cmdExit
        '
        Me.cmdExit.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdExit.Location = New System.Drawing.Point(369, 4)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(68, 35)
        Me.cmdExit.TabIndex = 13
        Me.cmdExit.Text = " 離開"
        Me.cmdExit.UseVisualStyleBackColor = True
        '
        'lblMsg
        '
        Me.lblMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMsg.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblMsg.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsg.Location = New System.Drawing.Point(8, 3)
        Me.lblMsg.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(356, 35)
        Me.lblMsg.TabIndex = 12
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'vsp
        '
        Me.vsp.Location = New System.Drawing.Point(5, 6)
        Me.vsp.Name = "vsp"
        Me.vsp.OcxState = CType(resources.GetObject("vsp.OcxState"), System.Windows.Forms.AxHost.State)
        Me.vsp.Size = New System.Drawing.Size(437, 469)
        Me.vsp.TabIndex = 3
        '
        'fgTmp
        '
        Me.fgTmp.ColumnInfo = "10,0,0,0,0,105,Columns:"
        Me.fgTmp.FixedCols = 0
        Me.fgTmp.FixedRows = 0
        Me.fgTmp.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgTmp.Location = New System.Drawing.Point(49, 64)
        Me.fgTmp.Name = "fgTmp"
        Me.fgTmp.NodeClosedPicture = Nothing
        Me.fgTmp.NodeOpenPicture = Nothing
        Me.fgTmp.OutlineCol = -1
        Me.fgTmp.Size = New System.Drawing.Size(224, 135)
        Me.fgTmp.TabIndex = 4
        Me.fgTmp.TreeColor = System.Drawing.Color.DarkGray
        Me.fgTmp.Visible = False
        '
        'picLogo
        '
        Me.picLogo.Image = CType(resources.GetObject("picLogo.Image"), System.Drawing.Image)
        Me.picLogo.Location = New System.Drawing.Point(189, 240)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(64, 43)
        Me.picLogo.TabIndex = 5
        Me.picLogo.TabStop = False
        Me.picLogo.Visible = False
        '
        'C1SizerLight1
        '
        Me.C1SizerLight1.SetAutoResize(Me, True)
        '
        'frmTM88
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(442, 522)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.fgTmp)
        Me.Controls.Add(Me.vsp)
        Me.Controls.Add(Me.pnlBottom)
        Me.Name = "frmTM88"
        Me.Text = "TM88列印預覽視窗"
        Me.pnlBottom.ResumeLayout(False)
        CType(Me.vsp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgTmp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' Designer-created controls; WithEvents lets handlers in other parts of this partial class
    ''' attach to them by name.
    ''' </summary>
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents vsp As AxVSPrinter8Lib.AxVSPrinter
    Friend WithEvents C1SizerLight1 As C1.Win.C1Sizer.C1SizerLight
    Friend WithEvents fgTmp As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox

    Public KPortSlipNo As Integer
    Dim mvPrintCheckServiceCap As Object
    ''' <summary>
    ''' URL template for SCLink_PrintQRCode; it must contain the literal date and table tokens that
    ''' the routine replaces, and an empty value stops that routine before any printer is touched.
    ''' </summary>
    Dim mvSCLinkQRCode As String
    Dim msPrintCheckGroupND As String
    Dim mvPrintCheckFreeTotal As String
    Dim msPrintCheckDeductPay As String
    Dim msPrintOrderOpenCode As String
    Dim mvMPOQRCodeSkipTO As Object
    Dim mvPrintOrderOpenItem As Object
    Dim msPrintPackDS As Object
    Dim msKPAlertQty As String
    Dim msPrintOrderNoAmt As String
    Dim msPrintOrderTotal As String
    Dim msPrintOrderSVC As String
    Dim msPrintOrderTableAgain As String
    Dim msPrintSlipNoT As String
    Dim msPrintCheckSkip As String
    Dim msPrintCheckInvHead As String
    Dim msPrintCheckSort As String
    Dim msPrintCheckChange As String
    Dim msPrintNoSeqNo As String
    Dim mvSlipRemark As String
    Dim mvSlipRemark1 As String
    Dim mvSlipRemark2 As String
    Dim mvSlipRemark3 As String
    Dim mvSlipRemark4 As String

    'PrintOrderFontSize/PrintCheckFontsize
    Dim miPrintOrderFontSize As Integer
    Dim miPrintOrderFontSizeH As Integer
    Dim miPrintCheckFontSize As Integer
    Dim miPrintCheckFontSizeH As Integer
    Dim mvPrintOrderFontBold As String
    Dim mvInvPrintPoint As String

    Dim mvTopMarginOrder As Integer
    Dim mvBELL_FLAG As Boolean
    Dim mvSortByType As String
    Dim msPrintKListTotal As String
    Dim miKPListFontSize As Integer
    Dim msPrintKListWithAmt As String

    Dim mvKListRemark As String
    Dim mvKPAddTblName As String
    Dim mvPrintTakeOutNo As String

    Dim mvPrintCheckNTAmt As String

    Dim mvPrintCheckLogo As String
    Dim mvPrintOrderLogo As String
    Dim mvPrintCheckBarCode As String

    Dim mvPrintCheckNoTblName As String
    Dim mvPrintCheckNoCheckNo As String
    Dim mvPrintCheckNoFreeAmt As String

    Dim msPrintCheckItemRemark As String
    Dim msPrintCheckHRemark As String
    Dim mvChkPrintCheck455Cut As String


    Dim mvPrintOrderNoTime As Object
    Dim msPrintOrderListAll As String
    '列印CustID
    Dim mvPrintOrderNoCustID As String
    '列印EnterTime
    Dim mvPrintOrderEnterTime As String
    Dim mvPrintOrderAddBox As String
    Dim mvPrintOrderAddLine As String
    Dim mvChkLPTRemarkDW As String

    Dim mvChkPrintKPremark As String
    Dim mvPrintPackRemark1 As String
    Dim mvPrintPackRemark2 As String
    Dim mvPrintPackFontSize As Single
    Dim mvChkNoServType As Object
    Dim mvChkNoDeductDetail As Object
    Dim mvPrintCheckNoTime As Object
    Dim msPrintCheckNoNo As Object
    Dim mvChkOrderSort As Object
    Dim msPrintOrderNoS2A1 As Object
    Dim msPrintOrderNoRemark As Object
    Dim mvCalcService As Object
    Dim mvServiceRate As Object
    Dim mvTaxCap As Object
    Dim mvTakeOutNS As Object
    Dim mvPrintCheckEnterTime As Object
    Dim msPrintCheckInvNo As Object
    Dim msPrintCheckVipName As Object
    Dim mvPrintCheckCustName As Object
    Dim mvPackSumKPTYPE As Object
    Dim mvHRemark As Object
    Dim mvKPPrintESC As Object
    Dim mvKPNoTakeOut As Object
    Dim mvChkPrintKPortCust As Object
    Dim mvKPListFontSize As Object
    Dim mvKPItemFontSize As Object
    Dim mvPrintNoAmt As Object
    Dim mvKPTakeOutSplit As Object
    Dim mvBELL_ALL As Object
    Dim mvKPTakeOutRED As Object
    Dim miKPortTopMargin As Integer
    Dim mvSlipTopMargin As Integer
    Dim miKPListTopMargin As Integer
    Public KPortFORM As String
    Dim mvKPPrintMenuRemark As String
    Dim mvKPPriceCapTail As String
    Dim mvTakeOutNoSlip As String
    Dim mvKPReturnNoSlip As String
    Dim mvKPSlipA1Line As String
    Dim mvLogMode As String
    Dim mvKPFire As String
    Dim mvPrintKListENG As String
    Dim mvTKSlipRemark As String
    Dim mvChkKPortItemTime As String
    Dim mvKPChangeItemRed As String
    Dim mvKPItemRed2 As String
    Dim mvChkPrintKPItemRED As String
    Dim mvCheckNo As String
    Dim mvOrderPID As String
    Dim mvCustTotal As Integer
    Dim mvServID As String
    Dim mvUserID As String
    Dim mvVIPNo As String
    Dim mvPayTypeDscp As String
    Dim mvPrintSNo As String
    ''' <summary>
    ''' Left margin passed to vsp.MarginLeft and used as the start X of every separator line in
    ''' PrintToGo.
    ''' </summary>
    Dim mvXLT As Integer
    Dim mvYLT As Integer
    ''' <summary>
    ''' Width of the separator lines on wide paper; on 58 mm paper PrintToGo uses a fixed 2800
    ''' instead.
    ''' </summary>
    Dim mvWidth As Integer
    Dim mvHeight As Integer
    Dim mvHideTimeMark As String
    Dim mvPrintCheckINV As String
    Dim mvPrintCheckENG As String
    Dim mvKPSlipMinLen As Integer
    Dim mvKPAlertQty As Object
    Dim mvKPLongSize As Object
    Dim mvTblPreFix As Object

    ''' <summary>
    ''' Returns True only when the whole document reaches EndDoc; any runtime error jumps to
    ''' ErrHand, is logged by ErrorSave, and the function exits still returning False.
    ''' </summary>
    Public Function PrintToGo(ByVal psPrinter As String, ByVal psCheckNo As String) As Object
        On Error GoTo ErrHand
        Dim strRemark(), ovRemark As String
        Dim mvIs58mm As String
        Dim msTemp As String
        Dim vRemark As String
        ' Set first so an error at any later step leaves the result False.
        PrintToGo = False
        mvIs58mm = GetSetting("AP7", "KP", "PrintCheck58mm", "")
        ' The printer name "NIP" forces the 58 mm layout regardless of the registry setting.
        If psPrinter = "NIP" Then mvIs58mm = "Y"
        vsp.Device = psPrinter
        vsp.StartDoc()
        vsp.MarginLeft = mvXLT
        vsp.SpaceBefore = 50
        vsp.LineSpacing = 110
        vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterTop
        vsp.FontSize = 12
        vsp.Paragraph = gCustName
        vsp.FontSize = 11
        msTemp = "<2800;"
        vsp.TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
        ' One-column borderless table sized by the "<2800;" format, with no header and the current
        ' month/day and time as its only cell.
        vsp.AddTable(msTemp, "", Format(Now, "MM/dd HH:mm"))
        vsp.FontSize = 12
        ' The rule width follows paper size: for example, with mvXLT 100 a 58 mm slip draws from
        ' 100 to 2900, otherwise from 100 to 100 + mvWidth.
        If mvIs58mm = "Y" Then
            vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + 2800, vsp.CurrentY)
        Else
            vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
        End If
        vsp.CurrentY = vsp.CurrentY + 200
        vsp.FontSize = 20
        vsp.FontBold = True
        vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taRightTop
        ' The check number is printed large and bold, passed through RightFS with a length of 4.
        vsp.Paragraph = "  號碼: " & RightFS(psCheckNo, 4)
        vsp.CurrentY = vsp.CurrentY + 200
        vsp.FontSize = 12
        vsp.FontBold = False
        If mvIs58mm = "Y" Then
            vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + 2800, vsp.CurrentY)
        Else
            vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
        End If
        vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taRightTop
        vsp.CurrentY = vsp.CurrentY + 200
        vsp.FontSize = 12
        vRemark = goFC.Param("PrintToGoRemark", "")
        ' Split uses the two literal characters backslash and n as the separator, not a newline,
        ' so the parameter text "A\nB" prints as two paragraphs, A and B.
        strRemark = Split(vRemark, "\n")
        If vRemark <> "" Then
            For Each ovRemark In strRemark
                vsp.Paragraph = ovRemark
            Next
        End If

        vsp.Paragraph = ""
        vsp.EndDoc()

        ' Reached only when EndDoc has run without error.
        PrintToGo = True
PROC_EXIT:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("frmTM88_PrintToGo", "")
        Resume PROC_EXIT
        Resume Next
    End Function

    ''' <summary>
    ''' Prints a self-order slip whose QR code encodes a menu URL for the given table, sent as raw
    ''' bytes to the printer port at 9600.
    ''' </summary>
    Private Sub EscMPO_QRCode(ByVal psPrinter As String, ByVal pvTblName As String, ByVal pvBNServPassCode As String, ByVal pvHRemark As String)
        'Open Customer Menu Self Order Tru QRCode
        Dim hPort As IntPtr
        On Error GoTo ErrHand
        Dim bytTemp As Byte()

        Dim sCMD As String
        ' When the port cannot be opened the user is shown a message and nothing is printed, but
        ' PROC_EXIT still tries to close the port.
        If Not EP_Open(psPrinter, hPort, 9600, 0) Then
            Dim msg As String = _T("出單機連線錯誤", "") & ":" & psPrinter
            frmMsg.ShowMsg(msg, "", False)
        Else
            Call EP_Put(psPrinter, hPort, ChrW(27) & ChrW(64))
            DoEvents()

            Dim MPOUrl As String
            Dim msPassCode As String
            Dim msHRemark As String
            Dim msQRCodeRemark As String
            ' Falls back to a fixed default URL when the MPOUrl parameter is not configured.
            If goFC.GetParamValue("MPOUrl", MPOUrl) = False Then
                MPOUrl = "http://192.168.1.101:3030/index.html"
            End If

            msPassCode = pvBNServPassCode
            msHRemark = pvHRemark
            ' An unset MPO_PrintOpenMsg leaves the extra message empty, so no extra line is
            ' printed.
            If goFC.GetParamValue("MPO_PrintOpenMsg", msQRCodeRemark) = False Then
                msQRCodeRemark = ""
            End If
            sCMD = ChrW(27) + ChrW(97) + ChrW(1)
            Call EP_Put(psPrinter, hPort, sCMD)
            'select font size
            sCMD = ChrW(27) & ChrW(33) & ChrW(48)
            Call EP_Put(psPrinter, hPort, sCMD)
            sCMD = ChrW(28) & ChrW(33) & ChrW(12)
            Call EP_Put(psPrinter, hPort, sCMD)
            '桌號
            sCMD = "桌:" & pvTblName & vbLf & vbLf
            Call EP_Put(psPrinter, hPort, sCMD)
            ' Only the table name is URL-escaped; the pass code and the remark are appended as is.
            ' Example: table A1, pass code 123, remark OT=5 gives base?tblid=A1&PassCode=123&OT=5.
            Dim url As String = MPOUrl & "?tblid=" & System.Uri.EscapeDataString(pvTblName)
            If msPassCode <> "" Then
                url = url & "&PassCode=" & msPassCode
            End If
            ' The header remark is added to the URL only when it starts with "OT="; any other
            ' remark is ignored here.
            If LeftFS(msHRemark, 3) = "OT=" Then
                url = url & "&" & msHRemark
            End If

            ' The QR code bytes are built by EPSON_TM.ESC_QRCode_CMD; SCLink_PrintQRCode passes
            ' the same arguments except 4 instead of 6 in the second position.
            bytTemp = EPSON_TM.ESC_QRCode_CMD(50, 6, 49, url)

            Call EP_Put(psPrinter, hPort, bytTemp)
            sCMD = vbLf
            Call EP_Put(psPrinter, hPort, sCMD)

            'select font size
            sCMD = ChrW(27) & ChrW(33) & ChrW(0)
            ' The two size sequences are sent again with zero arguments so the following lines
            ' print at a different size than the table line.
            Call EP_Put(psPrinter, hPort, sCMD)
            sCMD = ChrW(28) & ChrW(33) & ChrW(0)
            Call EP_Put(psPrinter, hPort, sCMD)
            Call EP_Put(psPrinter, hPort, "請用手機掃描我進行點餐" & vbLf)
            If msQRCodeRemark <> "" Then
                Call EP_Put(psPrinter, hPort, msQRCodeRemark & vbLf)
            End If
            sCMD = ChrW(27) + ChrW(64)
            Call EP_Put(psPrinter, hPort, sCMD)
        End If
' Runs on success, on open failure and after errors; Resume Next here keeps a failing EP_Close
' from raising again.
PROC_EXIT:
        On Error Resume Next
        Call EP_Close(psPrinter, hPort)
        Exit Sub
ErrHand:
        Call ErrorSave("frmTM88II_EscMPO_QRCode", "")
        Resume PROC_EXIT
        Resume Next
    End Sub
    ''' <summary>
    ''' Prints a scan-link QR code slip for an order, choosing the printer itself, with an optional
    ''' paper cut.
    ''' </summary>
    Public Sub SCLink_PrintQRCode(ByVal pvPrinter As String, ByVal pvOrderPID As String, ByVal pbCut As Boolean)
        '出Scan link QR Code
        Dim hPort As IntPtr
        On Error GoTo ErrHand
        Dim bytTemp As Byte()
        Dim msCmd As String
        Dim sPrinter As String
        ' Without a URL template the routine logs, tells the user and leaves before any printer is
        ' chosen.
        If mvSCLinkQRCode = "" Then
            msCmd = "SCLink_PrintQRCode: 沒有設定參數SCLinkQRCode."
            WriteLog(msCmd)
            frmMsg.ShowMsg(msCmd, "", False)
            GoTo PROC_EXIT
        End If
        'SCLinkPrinter
        Dim vSCLinkPrinter
        ' Printer choice order: the SCLinkPrinter parameter if set and installed, then pvPrinter
        ' if not empty (not checked for installation), then the OrderPrinter registry value, which
        ' must be installed or the routine exits.
        If bmADODB.GetParamValue("SCLinkPrinter", vSCLinkPrinter, Nothing) = False Then vSCLinkPrinter = ""
        If vSCLinkPrinter <> "" And IsPrinterInstalled(vSCLinkPrinter) = True Then
            sPrinter = vSCLinkPrinter
        Else
            If pvPrinter = "" Then
                sPrinter = GetSetting("AP7", "KP", "OrderPrinter", "")
                If IsPrinterInstalled(sPrinter) = False Then
                    Call WriteLog("SCLink_PrintQRCode 沒有安裝印表機:" & sPrinter)
                    GoTo PROC_EXIT
                End If
            Else
                sPrinter = pvPrinter
            End If
        End If
        ' An open failure only shows a message; the close at PROC_EXIT is still attempted.
        If Not EP_Open(sPrinter, hPort, 9600, 0) Then
            Dim msg As String = _T("出單機連線錯誤", "") & ":" & sPrinter
            frmMsg.ShowMsg(msg, "", False)
        Else
            Dim vDate
            Dim vURL
            Dim vRemark
            Dim vTmp
            Dim i As Integer
            vDate = Format(gOPDate, "yyyyMMdd")
            ' The date token in the template is replaced with gOPDate as eight digits (yyyyMMdd),
            ' then the table token with pvOrderPID, so an order "A5" puts A5 wherever that token
            ' appeared.
            vTmp = Replace(mvSCLinkQRCode, "日期", vDate)
            vURL = Replace(vTmp, "桌號", pvOrderPID)
            Call WriteLog("QRCode:" & vURL)
            Call WriteLog("pbCut" & pbCut)

            msCmd = ChrW(27) & ChrW(64)
            Call EP_Put(sPrinter, hPort, msCmd)
            DoEvents()

            msCmd = ChrW(27) + ChrW(97) + ChrW(1)
            Call EP_Put(sPrinter, hPort, msCmd)

            msCmd = "桌:" & pvOrderPID & vbLf & vbLf
            Call EP_Put(sPrinter, hPort, msCmd)

            bytTemp = EPSON_TM.ESC_QRCode_CMD(50, 4, 49, vURL)
            Call EP_Put(sPrinter, hPort, bytTemp)

            msCmd = vbLf
            Call EP_Put(sPrinter, hPort, msCmd)

            msCmd = "----------------------------------" & vbLf
            Call EP_Put(sPrinter, hPort, msCmd)

            If bmADODB.GetParamValue("SCLinkRemark", vRemark, Nothing) = False Then vRemark = ""
            ' With no SCLinkRemark parameter a fixed default line is printed instead.
            If vRemark = "" Then
                msCmd = "請用手機掃描, 進行問卷調查" & vbLf
                Call EP_Put(sPrinter, hPort, msCmd)
            Else
                ' The remark is split on single backslashes, each piece printed on its own line,
                ' so "Thanks\Welcome" prints two lines.
                vTmp = Split(vRemark, "\")
                For i = 0 To UBound(vTmp)
                    msCmd = vTmp(i) + vbLf
                    Call EP_Put(sPrinter, hPort, msCmd)
                Next
            End If
            'SkipFeed
            msCmd = ChrW(27) + ChrW(100) + ChrW(4)
            Call EP_Put(sPrinter, hPort, msCmd)
            ' The cut sequence is sent only when the caller asks for it; the feed before it is
            ' always sent.
            If pbCut = True Then
                msCmd = ChrW(27) + ChrW(105) + ChrW(1)
                Call EP_Put(sPrinter, hPort, msCmd)
            End If
            msCmd = ChrW(27) + ChrW(64)
            Call EP_Put(sPrinter, hPort, msCmd)
        End If
' Reached on every path, including the early exits, so closing sPrinter may run on a port that was
' never opened; errors are ignored here.
PROC_EXIT:
        On Error Resume Next
        Call EP_Close(sPrinter, hPort)
        Exit Sub
ErrHand:
        Call ErrorProc("frmTM88II_SCLink_PrintQRCode")
        Resume PROC_EXIT
        Resume Next
    End Sub

End Class
