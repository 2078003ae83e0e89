Imports ADODB
Imports System.Data.SqlDbType

Imports bmBase

''' <summary>
''' Record for the VCardLog table, one stored-value card transaction. The same text is used for both
''' top-ups and redemptions, and TxnType tells them apart.
''' </summary>
Public Class VCardLog
    Inherits FitsData

    Public Sub New()
        MyBase.New("VCardLog")
    End Sub
    Public Sub New(ByVal pCnt As FitsConnection)
        MyBase.New("VCardLog", pCnt)
    End Sub
    Public Sub New(ByVal pRS As FitsRS)
        MyBase.New("VCardLog", pRS)
    End Sub

    ' (旅館業)
    Public Property TxnDept() As String
        Set(ByVal Value As String)
            Item("TxnDept") = Value
        End Set
        Get
            Return Item("TxnDept")
        End Get
    End Property

    ' 超值卡作業(超值卡儲值，超值卡兌換)
    Public Property TxnType() As String
        Set(ByVal Value As String)
            Item("TxnType") = Value
        End Set
        Get
            Return Item("TxnType")
        End Get
    End Property

    ' 超值卡號
    Public Property CardNo() As String
        Set(ByVal Value As String)
            Item("CardNo") = Value
        End Set
        Get
            Return Item("CardNo")
        End Get
    End Property

    ' 異動日期(xxxx/xx/xx)
    Public Property TxnDate() As String
        Set(ByVal Value As String)
            Item("TxnDate") = Value
        End Set
        Get
            Dim vTp As String
            vTp = Item("TxnDate")
            ' Empty text, or text that IsDate rejects, returns "" with no error. Any other value
            ' is reformatted with bmBase.gCalendar.
            If vTp = "" Then Return ""
            If IsDate(vTp) = False Then Return ""
            Return Format(CVDate(vTp), bmBase.gCalendar)
        End Get
    End Property
    ''' <summary>
    ''' Returns the stored text without validation or formatting.
    ''' </summary>
    Public Function GetTxnDate() As String
        Return Item("TxnDate")
    End Function

    ' 異動金額(儲值金額，兌換消費金額)
    Public Property TxnAmt() As Decimal
        Set(ByVal Value As Decimal)
            Item("TxnAmt") = Value
        End Set
        Get
            ' Val keeps a leading minus sign and stops at a comma, so "-1,500" gives -1. The
            ' Double result becomes Decimal.
            Return Val(Item("TxnAmt"))
        End Get
    End Property

    ' 異動點數(儲值點數，兌換商品點數)
    Public Property TxnPoint() As Long
        Set(ByVal Value As Long)
            Item("TxnPoint") = Value
        End Set
        Get
            ' The Val result is rounded half to even into a Long, so "7.5" gives 8 and "6.5" gives
            ' 6. Empty text gives 0.
            Return Val(Item("TxnPoint"))
        End Get
    End Property

    ' 參考單號(由APHoneTerm產生/APVIPIPad產生)
    Public Property RefCheckNo() As String
        Set(ByVal Value As String)
            Item("RefCheckNo") = Value
        End Set
        Get
            Return Item("RefCheckNo")
        End Get
    End Property

    ' POS機台號
    Public Property POSID() As String
        Set(ByVal Value As String)
            Item("POSID") = Value
        End Set
        Get
            Return Item("POSID")
        End Get
    End Property

End Class

''' <summary>
''' Record for the VIPPointI table. VIPNo may hold either a member number or a card number, so the
''' value alone does not say which.
''' </summary>
Public Class VIPPointI
    Inherits FitsData

    Public Sub New()
        MyBase.New("VIPPointI")
    End Sub
    Public Sub New(ByVal pCnt As FitsConnection)
        MyBase.New("VIPPointI", pCnt)
    End Sub
    Public Sub New(ByVal pRS As FitsRS)
        MyBase.New("VIPPointI", pRS)
    End Sub

    ' 會員號，超值卡號
    Public Property VIPNo() As String
        Set(ByVal Value As String)
            Item("VIPNo") = Value
        End Set
        Get
            Return Item("VIPNo")
        End Get
    End Property

    ' 會員姓名，超值卡姓名
    Public Property VIPName() As String
        Set(ByVal Value As String)
            Item("VIPName") = Value
        End Set
        Get
            Return Item("VIPName")
        End Get
    End Property

    ' 項目類別(餐飲類，旅館類，遊樂類，商品類)
    Public Property ItemType() As String
        Set(ByVal Value As String)
            Item("ItemType") = Value
        End Set
        Get
            Return Item("ItemType")
        End Get
    End Property

    ' 交易日期(xxxx/xx/xx)
    Public Property TransDate() As String
        Set(ByVal Value As String)
            Item("TransDate") = Value
        End Set
        Get
            Dim vTp As String
            vTp = Item("TransDate")
            ' Empty text, or text that IsDate rejects, returns "". Any other value is reformatted
            ' with bmBase.gCalendar.
            If vTp = "" Then Return ""
            If IsDate(vTp) = False Then Return ""
            Return Format(CVDate(vTp), bmBase.gCalendar)
        End Get
    End Property
    Public Function GetTransDate() As String
        Return Item("TransDate")
    End Function

    ' 點數
    Public Property Point() As Long
        Set(ByVal Value As Long)
            Item("Point") = Value
        End Set
        Get
            ' Negative text such as "-20" reads as -20. Non-numeric text reads as 0.
            Return Val(Item("Point"))
        End Get
    End Property
    
End Class

''' <summary>
''' Record for the xxPARAM table, one parameter per row. ParamValue is always returned as stored
''' text, and each caller converts it as needed.
''' </summary>
Public Class xxPARAM
    Inherits FitsData

    Public Sub New()
        MyBase.New("xxPARAM")
    End Sub
    Public Sub New(ByVal pCnt As FitsConnection)
        MyBase.New("xxPARAM", pCnt)
    End Sub
    Public Sub New(ByVal pRS As FitsRS)
        MyBase.New("xxPARAM", pRS)
    End Sub

    ' 參數ID
    Public Property ParamID() As String
        Set(ByVal Value As String)
            Item("ParamID") = Value
        End Set
        Get
            Return Item("ParamID")
        End Get
    End Property

    ' 參數描述
    Public Property ParamName() As String
        Set(ByVal Value As String)
            Item("ParamName") = Value
        End Set
        Get
            Return Item("ParamName")
        End Get
    End Property

    ' 參數設定值
    Public Property ParamValue() As String
        Set(ByVal Value As String)
            Item("ParamValue") = Value
        End Set
        Get
            Return Item("ParamValue")
        End Get
    End Property

End Class
