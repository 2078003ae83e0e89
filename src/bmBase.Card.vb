Option Strict Off
Option Explicit On

Partial Module bmBase

    ''' <summary>
    ''' Card brand from the leading digits of a card number (masked digits may follow): the
    ''' INVOICE.CardType of an invoice paid by card (fmAP220.InvoiceEdit.vb) and the brand on an NCCC slip
    ''' (fmEDC.ETicket.vb). "" when the number is empty or of no known brand.
    ''' </summary>
    Public Function GetCreditCardType(ByVal psCardNo As String) As String
        Dim lsNo As String
        Dim liP2 As Integer, liP4 As Integer

        lsNo = Replace(Replace(Trim(psCardNo & ""), "-", ""), " ", "")
        liP2 = Val(Left(lsNo, 2))
        liP4 = Val(Left(lsNo, 4))
        Select Case True
            Case Left(lsNo, 1) = "4"
                Return "VISA"
            Case (liP2 >= 51 And liP2 <= 55) Or (liP4 >= 2221 And liP4 <= 2720)
                Return "MASTER"
            Case liP4 >= 3528 And liP4 <= 3589
                Return "JCB"
            Case liP2 = 34 Or liP2 = 37
                Return "AMEX"
            Case liP2 = 62
                Return "CUP"
        End Select
        Return ""
    End Function

End Module
