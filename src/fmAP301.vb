' Declares one part of a Windows Forms form: its dispose logic, the controls it holds with event
' wiring, and fields that keep state across the form's methods. The controls include a docking tab
' page, buttons, a text box, a label, a panel and several classic flex grids.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The container is disposed only on an explicit Dispose call, not during finalization,
            ' and it stays Nothing if no components were ever added.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This sits in Finally so the base form still disposes even when disposing the
            ' container throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses attach methods to these controls' events.
    ''' </summary>
    Friend WithEvents pag4 As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents cmdPrintCustRpt As System.Windows.Forms.Button
    Friend WithEvents cmdSaveSetting As System.Windows.Forms.Button
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents fgCustRpt As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents fgCustRptSetting As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdSetAR01Key As System.Windows.Forms.Button
    Friend WithEvents cmdAVMPayCheck As System.Windows.Forms.Button
    Friend WithEvents fgSumKPTypeAmt As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents pnlNo As System.Windows.Forms.Panel
    Friend WithEvents cmdPrintD1 As System.Windows.Forms.Button
    Friend WithEvents cmdPrint_M As System.Windows.Forms.Button
    Friend WithEvents fgSort As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic

    Dim muDaySum As udt_DaySum

    ''' <summary>
    ''' Each of these strings is Nothing until some method assigns it.
    ''' </summary>
    Dim mvAR01Key As String
    Dim mvAR01SendBuf As String
    Dim mvDailyReportItemSum As String
    Dim mvBatchKey As String
    '---------------

    Dim moPrintForm As frmVSPBlank        'VBCODER- COMMENT:列印(VSPrinter) 有使用

    '---------------
    Dim msDRCountS1 As String
    Dim msDRPrintTimeRpt As String
    Dim msDRPrintTblType As String
    Dim msDRNoDoItemDetail As String
    Dim msDRInvoiceSum As String
    Dim msDRPrintFreeAmtSum As String
    Dim msDRPrintCashCount As String

    Dim msDRTaxIsSales As String

End Class
