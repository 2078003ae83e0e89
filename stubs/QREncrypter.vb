' Stands in for com.tradevan.qrutil.QREncrypter, the e-invoice QR-code encrypter library.
' QRCodeINV builds the fixed 77-character head of the left QR code of the e-invoice proof as the
' public e-invoice QR-code specification lays it out: invoice no.(10) + ROC date yyyMMdd(7) +
' random code(4) + sales amount(8 hex) + total amount(8 hex) + buyer id(8) + seller id(8) +
' Base64 of AES-128-CBC(invoice no. + random code) with the hex AES key (24).
Imports System.Security.Cryptography
Imports System.Text

Namespace com.tradevan.qrutil
    Public Class QREncrypter
        '規格書所定的初始向量
        Private Const mcIV As String = "Dt8lyToo17X/XkXaQvihuA=="

        Public Function QRCodeINV(ByVal InvoiceNumber As String, ByVal InvoiceDate As String, ByVal InvoiceTime As String,
                                  ByVal RandomNumber As String, ByVal SalesAmount As Decimal, ByVal TaxAmount As Decimal,
                                  ByVal TotalAmount As Decimal, ByVal BuyerIdentifier As String, ByVal RepresentIdentifier As String,
                                  ByVal SellerIdentifier As String, ByVal BusinessIdentifier As String, ByVal AESKey As String) As String
            Dim ldDate As Date
            '一般消費者的買方統編為 00000000
            If BuyerIdentifier = "" Then BuyerIdentifier = "00000000"
            If Len(InvoiceNumber) <> 10 Then Throw New ArgumentException("InvoiceNumber: " & InvoiceNumber)
            If Len(InvoiceDate) <> 7 OrElse Not IsNumeric(InvoiceDate) OrElse
               Not Date.TryParseExact((CInt(Left(InvoiceDate, 3)) + 1911) & Mid(InvoiceDate, 4), "yyyyMMdd", Nothing,
                                      Globalization.DateTimeStyles.None, ldDate) Then
                Throw New ArgumentException("InvoiceDate: " & InvoiceDate)
            End If
            If Len(RandomNumber) <> 4 Then Throw New ArgumentException("RandomNumber: " & RandomNumber)
            If SalesAmount < 0 Or TaxAmount < 0 Or TotalAmount < 0 Then Throw New ArgumentException("Amount < 0")
            If Len(BuyerIdentifier) <> 8 Then Throw New ArgumentException("BuyerIdentifier: " & BuyerIdentifier)
            If Len(SellerIdentifier) <> 8 Then Throw New ArgumentException("SellerIdentifier: " & SellerIdentifier)
            Return InvoiceNumber & InvoiceDate & RandomNumber &
                   Convert.ToInt32(SalesAmount).ToString("x8") & Convert.ToInt32(TotalAmount).ToString("x8") &
                   BuyerIdentifier & SellerIdentifier & AESEncrypt(InvoiceNumber & RandomNumber, AESKey)
        End Function

        '金鑰為 32 個十六進位字元 (128 bits); 不合者丟出例外
        Private Function AESEncrypt(ByVal psText As String, ByVal psHexKey As String) As String
            Dim lbKey(15) As Byte
            Dim li As Integer
            If Len(psHexKey) <> 32 Then Throw New ArgumentException("AESKey")
            For li = 0 To 15
                lbKey(li) = Convert.ToByte(psHexKey.Substring(li * 2, 2), 16)
            Next
            Using loAES As New RijndaelManaged()
                loAES.KeySize = 128
                loAES.BlockSize = 128
                loAES.Mode = CipherMode.CBC
                loAES.Padding = PaddingMode.PKCS7
                loAES.Key = lbKey
                loAES.IV = Convert.FromBase64String(mcIV)
                Dim lbText() As Byte = Encoding.ASCII.GetBytes(psText)
                Return Convert.ToBase64String(loAES.CreateEncryptor().TransformFinalBlock(lbText, 0, lbText.Length))
            End Using
        End Function
    End Class
End Namespace
