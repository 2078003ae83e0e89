' Declares fields and column positions for a customer grid on this Windows form, and disposes the
' form's designer components, always passing control to the base form's Dispose.
Imports QREncrypter

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class fmAP209
    Inherits System.Windows.Forms.Form

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

#Region " 変数定義  "
    'プログラム区別

    Private msDRPrintCashCount As String        '計算印刷 現金メニューのプログラムID

#Region " FlexGrid列定義 "
    Private mAreaGrid As FitsGrid
    Private mTblGrid As FitsGrid

    'fgCust
    Private Const FGCUST_RNo = 0                '行№
    ''' <summary>
    ''' Column indexes of the customer grid count from 0, where the row number sits, so the customer
    ''' code is column 1 and the balance column 5.
    ''' </summary>
    Private Const FGCUST_CustNo = 1             '顧客ｺｰﾄﾞ
    Private Const FGCUST_CustName = 2           '顧客名
    Private Const FGCUST_FirstDate = 3          '初回有料日
    Private Const FGCUST_Point = 4              'ポイント率
    Private Const FGCUST_CheckAmt = 5           '残高
#End Region

#Region " 画面項目用List "
#End Region
#End Region

    'Form は dispose をオーバーライドして、コンポーネント一覧をクリーンアップします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even when disposing the components throws.
        Try
            ' Components are released only on an explicit dispose, and only when the container was
            ' ever created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
