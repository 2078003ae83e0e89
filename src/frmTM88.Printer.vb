Option Strict Off
Option Explicit On

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>True when the slip printer psPrinter is known (see frmVSPBlank.IsPrinterInstalled).</summary>
    Public Function IsPrinterInstalled(ByVal psPrinter As String) As Boolean
        IsPrinterInstalled = frmVSPBlank.IsPrinterInstalled(psPrinter)
    End Function

End Class
