Option Strict Off
Option Explicit On

''' <summary>Preview window of fmAP220's check lists: the same window as frmVSPBlank.</summary>
Public Class frmPrint
    Inherits frmVSPBlank
End Class
