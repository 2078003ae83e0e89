Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The LANRAREL daily report's dine-type lines (內用, 外帶, UE, FP): count and sum of the day's
    ''' bills not voided whose order sat at a table of type psTblType, counted as for CYT.
    ''' </summary>
    Private Sub calcTblTypeByLANRAREL(ByVal psOPDate As String, ByVal psTblType As String, ByRef piCount As Integer,
        ByRef piAmt As Decimal)
        calcTblTypeByCYT(psOPDate, psTblType, piCount, piAmt)
    End Sub

End Class
