Imports ADODB
Imports System.Data.SqlDbType

Imports bmBase

''' <summary>
''' Record for the ORDERH table. Every constructor passes the same table name to FitsData, so the
''' only difference is where the data comes from: nothing, a connection, or an existing FitsRS.
''' </summary>
Public Class ORDERH
    Inherits FitsData

    Public Sub New()
        MyBase.New("ORDERH")
    End Sub
    Public Sub New(ByVal pCnt As FitsConnection)
        MyBase.New("ORDERH", pCnt)
    End Sub
    Public Sub New(ByVal pRS As FitsRS)
        MyBase.New("ORDERH", pRS)
    End Sub

    ' 營業日期(xxxx/xx/xx)
    Public Property OPDate() As String
        Set(ByVal Value As String)
            Item("OPDate") = Value
        End Set
        Get
            Dim vTp As String
            ' Empty text returns "". So does text that IsDate rejects, and no error is raised. Any
            ' other value is reformatted with bmBase.gCalendar, so the text shown can differ from
            ' the text stored.
            vTp = Item("OPDate")
            If vTp = "" Then Return ""
            If IsDate(vTp) = False Then Return ""
            Return Format(CVDate(vTp), bmBase.gCalendar)
        End Get
    End Property
    ''' <summary>
    ''' Returns the stored text unformatted and unchecked. Unlike OPDate, an invalid value comes
    ''' back as it was stored instead of as "".
    ''' </summary>
    Public Function GetOPDate() As String
        Return Item("OPDate")
    End Function

    ' 訂單編號(由APTaskP10產生)
    Public Property OrderPID() As String
        Set(ByVal Value As String)
            Item("OrderPID") = Value
        End Set
        Get
            Return Item("OrderPID")
        End Get
    End Property

    ' 訂單日期(xxxx/xx/xx)
    Public Property OrderDate() As String
        Set(ByVal Value As String)
            Item("OrderDate") = Value
        End Set
        Get
            Dim vTp As String
            vTp = Item("OrderDate")
            If vTp = "" Then Return ""
            If IsDate(vTp) = False Then Return ""
            Return Format(CVDate(vTp), bmBase.gCalendar)
        End Get
    End Property
    Public Function GetOrderDate() As String
        Return Item("OrderDate")
    End Function

    ' 區域號碼
    Public Property AreaNo() As Integer
        Set(ByVal Value As Integer)
            Item("AreaNo") = Value
        End Set
        Get
            ' Val reads only the leading number and gives 0 for empty text, so "12A" gives 12. The
            ' Double is then rounded half to even into an Integer, so "2.5" gives 2. A value
            ' beyond the Integer range throws.
            Return Val(Item("AreaNo"))
        End Get
    End Property

    ' 桌號
    Public Property TblNo() As Integer
        Set(ByVal Value As Integer)
            Item("TblNo") = Value
        End Set
        Get
            Return Val(Item("TblNo"))
        End Get
    End Property

    ' 桌名
    Public Property TblName() As String
        Set(ByVal Value As String)
            Item("TblName") = Value
        End Set
        Get
            Return Item("TblName")
        End Get
    End Property

    ' 桌次
    Public Property TblSeq() As Integer
        Set(ByVal Value As Integer)
            Item("TblSeq") = Value
        End Set
        Get
            Return Val(Item("TblSeq"))
        End Get
    End Property

    ' 結帳總金額
    Public Property OrderAmt() As Decimal
        Set(ByVal Value As Decimal)
            Item("OrderAmt") = Value
        End Set
        Get
            ' Val always treats "." as the decimal point, whatever the culture, and stops at the
            ' first comma, so "1,200.50" gives 1. The result is a Double, so the amount passes
            ' through floating point before it becomes Decimal.
            Return Val(Item("OrderAmt"))
        End Get
    End Property

    ' 結帳號(統一編號，公司行號))
    Public Property CheckNo() As String
        Set(ByVal Value As String)
            Item("CheckNo") = Value
        End Set
        Get
            Return Item("CheckNo")
        End Get
    End Property

    ' 結帳時間
    Public Property BillTime() As String
        Set(ByVal Value As String)
            Item("BillTime") = Value
        End Set
        Get
            Return Item("BillTime")
        End Get
    End Property

    ' 客數(合計人數)
    Public Property CustTotal() As Integer
        Set(ByVal Value As Integer)
            Item("CustTotal") = Value
        End Set
        Get
            Return Val(Item("CustTotal"))
        End Get
    End Property

    ' 折扣人數額計
    Public Property CustCount01() As Long
        Set(ByVal Value As Long)
            Item("CustCount01") = Value
        End Set
        Get
            ' A Val result is rounded into a Long, so "3.5" gives 4 and empty text gives 0.
            Return Val(Item("CustCount01"))
        End Get
    End Property

    ' 優惠人數額計
    Public Property CustCount02() As Long
        Set(ByVal Value As Long)
            Item("CustCount02") = Value
        End Set
        Get
            Return Val(Item("CustCount02"))
        End Get
    End Property

    ' (保留未使用)
    Public Property CustCount03() As Long
        Set(ByVal Value As Long)
            Item("CustCount03") = Value
        End Set
        Get
            Return Val(Item("CustCount03"))
        End Get
    End Property

    ' (保留未使用)
    Public Property CustCount04() As Long
        Set(ByVal Value As Long)
            Item("CustCount04") = Value
        End Set
        Get
            Return Val(Item("CustCount04"))
        End Get
    End Property

    ' 結帳人員服侍生編號
    Public Property ServID() As String
        Set(ByVal Value As String)
            Item("ServID") = Value
        End Set
        Get
            Return Item("ServID")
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

    ' 地點(餐廳)
    Public Property StoreID() As String
        Set(ByVal Value As String)
            Item("StoreID") = Value
        End Set
        Get
            Return Item("StoreID")
        End Get
    End Property


End Class
