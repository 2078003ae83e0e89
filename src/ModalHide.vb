Option Strict Off
Option Explicit On

' Under Windows, hiding a window that ShowDialog shows ends the dialog, and the code closes its
' order-item and payment dialogs that way (Me.Hide() in cmdExit / cmdOK). Mono's ShowDialog keeps
' its modal loop running for a hidden window, which leaves the caller's window dead: here a
' hidden dialog ends its ShowDialog as under Windows.

Partial Public Class fmQryOrder
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(value)
        If Not value AndAlso Modal AndAlso DialogResult = System.Windows.Forms.DialogResult.None Then DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
End Class

Partial Public Class fmPayType
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(value)
        If Not value AndAlso Modal AndAlso DialogResult = System.Windows.Forms.DialogResult.None Then DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
End Class
