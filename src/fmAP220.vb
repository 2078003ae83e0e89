' Declares the controls, fields and grid column constants of a Windows Forms form, and lets it
' dispose of its component container. The controls include a card-log grid, a calendar panel with
' seven weekday labels, a date-setting panel and several action buttons. Four groups of constants
' give column indexes, each built by adding one to the previous, so that grid cells can be
' addressed by name. String fields hold SQL text for four queries, and other fields keep state
' shared across the class.
Imports ADODB

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base Dispose still runs if disposing the component container
        ' throws.
        Try
            ' The container is disposed only on an explicit Dispose call (disposing True), and
            ' only when one exists; it stays Nothing if no components were ever added.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This runs on every path, so the base form always releases its own resources.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods attach to these controls' events through Handles clauses.
    ''' </summary>
    Friend WithEvents cmdVCardTXN As System.Windows.Forms.Button
    ''' <summary>
    ''' Cells of this grid are addressed with the fgVCardLog_ column constants below.
    ''' </summary>
    Friend WithEvents fgVCardLog As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents pnlCalendar As System.Windows.Forms.Panel
    Friend WithEvents lblWeekday7 As System.Windows.Forms.Label
    Friend WithEvents lblWeekday6 As System.Windows.Forms.Label
    Friend WithEvents lblWeekday5 As System.Windows.Forms.Label
    Friend WithEvents lblWeekday4 As System.Windows.Forms.Label
    Friend WithEvents lblWeekday3 As System.Windows.Forms.Label
    Friend WithEvents lblWeekday2 As System.Windows.Forms.Label
    Friend WithEvents lblWeekday1 As System.Windows.Forms.Label
    Friend WithEvents pnlDateSet As System.Windows.Forms.Panel
    Friend WithEvents txtProcDate As System.Windows.Forms.TextBox
    Friend WithEvents lbl02 As System.Windows.Forms.Label
    Friend WithEvents cboMonth As System.Windows.Forms.ComboBox
    Friend WithEvents cmdToday As System.Windows.Forms.Button
    Friend WithEvents cmdNextYear As System.Windows.Forms.Button
    Friend WithEvents cmdPrevYear As System.Windows.Forms.Button
    Friend WithEvents cmdNext As System.Windows.Forms.Button
    Friend WithEvents cmdPrev As System.Windows.Forms.Button
    Friend WithEvents cmdUpdateBNo As System.Windows.Forms.Button
    Friend WithEvents pnlInv01 As System.Windows.Forms.Panel
    Friend WithEvents cmdPrintInvEList2 As System.Windows.Forms.Button
    Friend WithEvents cmdReGenInvFile As System.Windows.Forms.Button
    Friend WithEvents cmdVoidLinePay As System.Windows.Forms.Button
    Friend WithEvents cmdVCardTXN82 As System.Windows.Forms.Button
    Friend WithEvents cmdVCardTXN85 As System.Windows.Forms.Button
    Friend WithEvents pnlInvEButton As System.Windows.Forms.Panel
    Friend WithEvents cmdVoidUPay As System.Windows.Forms.Button
    Friend WithEvents cmdVoid12CM As System.Windows.Forms.Button
    Friend WithEvents cmdVoidIPASS As System.Windows.Forms.Button

#Region "Variable Declare"

    '版本統一做在這一個變數內

    Private mvLastDayUpdate
    Private mvLastModifyDay

    '存放LINEPAY手機載具號碼
    Private mvCheckNo As String
    'LINEPAY交易的UUID
    '2016/08/30增加，改為實用台開API
    Private mvTKAPID As String
    ''' <summary>
    ''' This String field, like mvCheckNo and mvTKAPID, starts as Nothing until the class assigns
    ''' it.
    ''' </summary>
    Private mvVoidTK As String

#End Region

#Region "Table Name"

    '配合FlexGrid做出的 Index常數
    Private Const PAGE_VCardLog = 8

    ''' <summary>
    ''' Each index adds one to the one before, so inserting a column needs a single new line and
    ''' shifts every later index; here FG1_OPDate is 0 and FG1_RNo works out to 25, giving 26
    ''' columns. VB names ignore case, so fg1_CustTotal and FG1_CustTotal would be the same
    ''' identifier.
    ''' </summary>
    Private Const FG1_OPDate = 0
    Private Const FG1_CheckDate = FG1_OPDate + 1
    Private Const FG1_ShiftID = FG1_CheckDate + 1
    Private Const FG1_CheckNo = FG1_ShiftID + 1
    Private Const FG1_BillTime = FG1_CheckNo + 1
    Private Const fg1_CustTotal = FG1_BillTime + 1
    Private Const FG1_OrderAmt = fg1_CustTotal + 1
    Private Const FG1_Service = FG1_OrderAmt + 1
    Private Const FG1_Tax = FG1_Service + 1
    Private Const FG1_Discount = FG1_Tax + 1
    Private Const FG1_DeductAmt = FG1_Discount + 1
    Private Const fg1_CheckAmt = FG1_DeductAmt + 1
    Private Const fg1_CashAmt = fg1_CheckAmt + 1
    Private Const fg1_PayType = fg1_CashAmt + 1
    Private Const FG1_VIPNo = fg1_PayType + 1
    Private Const FG1_PayAmt1 = FG1_VIPNo + 1
    Private Const FG1_PayAmt2 = FG1_PayAmt1 + 1
    Private Const FG1_PayAmt3 = FG1_PayAmt2 + 1
    Private Const FG1_PayAmt4 = FG1_PayAmt3 + 1
    Private Const fg1_UserID = FG1_PayAmt4 + 1
    Private Const FG1_POSID = fg1_UserID + 1
    Private Const FG1_Remark = FG1_POSID + 1
    Private Const FG1_CustNo = FG1_Remark + 1
    Private Const FG1_FileDate = FG1_CustNo + 1
    Private Const FG1_UpdDate = FG1_FileDate + 1
    Private Const FG1_RNo = FG1_UpdDate + 1

    ''' <summary>
    ''' Same chaining: FG2_OrderDate is 0 and FG2_RNo is 15, giving 16 columns; FG2_OPDate comes
    ''' near the end at 14, unlike FG1_OPDate at 0.
    ''' </summary>
    Private Const FG2_OrderDate = 0
    Private Const FG2_AreaNo = FG2_OrderDate + 1
    Private Const FG2_TblNo = FG2_AreaNo + 1
    Private Const FG2_TblName = FG2_TblNo + 1
    Private Const FG2_OrderPID = FG2_TblName + 1
    Private Const FG2_CustTotal = FG2_OrderPID + 1
    Private Const FG2_OrderAmt = FG2_CustTotal + 1
    Private Const FG2_CheckNo = FG2_OrderAmt + 1
    Private Const FG2_BillTime = FG2_CheckNo + 1
    Private Const FG2_ServID = FG2_BillTime + 1
    Private Const FG2_UserID = FG2_ServID + 1
    Private Const FG2_Remark = FG2_UserID + 1
    Private Const FG2_POSID = FG2_Remark + 1
    Private Const FG2_FileDate = FG2_POSID + 1
    Private Const FG2_OPDate = FG2_FileDate + 1
    Private Const FG2_RNo = FG2_OPDate + 1

    ''' <summary>
    ''' Here the record number comes first: FGInv_RNo is 0 and FGInv_UpdDate is 16, giving 17
    ''' columns.
    ''' </summary>
    Private Const FGInv_RNo = 0
    Private Const FGInv_DelMark = FGInv_RNo + 1
    Private Const FGInv_InvNo = FGInv_DelMark + 1
    Private Const FGInv_BNo = FGInv_InvNo + 1
    Private Const FGInv_CheckNo = FGInv_BNo + 1
    Private Const FGInv_InvMonth = FGInv_CheckNo + 1
    Private Const FGInv_InvDate = FGInv_InvMonth + 1
    Private Const FGInv_InvType = FGInv_InvDate + 1
    Private Const FGInv_OPDate = FGInv_InvType + 1
    Private Const FGInv_SCharge = FGInv_OPDate + 1
    Private Const FGInv_InvAmt = FGInv_SCharge + 1
    Private Const FGInv_UserID = FGInv_InvAmt + 1
    Private Const FGInv_Remark = FGInv_UserID + 1
    Private Const FGInv_CardType = FGInv_Remark + 1
    Private Const FGInv_POSID = FGInv_CardType + 1
    Private Const FGInv_FileDate = FGInv_POSID + 1
    Private Const FGInv_UpdDate = FGInv_FileDate + 1

    ''' <summary>
    ''' Record number first again: fgVCardLog_RNo is 0 and fgVCardLog_TxnDate is 11, giving 12
    ''' columns.
    ''' </summary>
    Private Const fgVCardLog_RNo = 0
    Private Const fgVCardLog_CheckNo = fgVCardLog_RNo + 1
    Private Const fgVCardLog_TxnType = fgVCardLog_CheckNo + 1
    Private Const fgVCardLog_CardNo = fgVCardLog_TxnType + 1
    Private Const fgVCardLog_TxnAmt = fgVCardLog_CardNo + 1
    Private Const fgVCardLog_TxnPoint = fgVCardLog_TxnAmt + 1
    Private Const fgVCardLog_POSID = fgVCardLog_TxnPoint + 1
    Private Const fgVCardLog_UserID = fgVCardLog_POSID + 1
    Private Const fgVCardLog_Remark = fgVCardLog_UserID + 1
    Private Const fgVCardLog_FileDate = fgVCardLog_Remark + 1
    Private Const fgVCardLog_TxnDept = fgVCardLog_FileDate + 1
    Private Const fgVCardLog_TxnDate = fgVCardLog_TxnDept + 1

#End Region

#Region "SQL Command"

    ''' <summary>
    ''' These SQL strings start as Nothing and must be given their text before any query uses them.
    ''' </summary>
    Private msSQLOCHECK As String

    Private mvSQLINVOICE As String

    Private mvSQLORDERH As String

    Private msSQLVCARDLOG As String

#End Region

#Region "Others Variable"

    ' 根據店代號設定備份檔匯出的存放路徑
    Private mvBackupDir As String
    '整批加入
    Private mvInvHead1
    '雙口味计算客用人数用
    Private gInputCustCount

    '日曆按鈕管理

    '點選日曆按鈕的顏色紀錄
    Private _currentButton As Button

#End Region

End Class
