Imports ADODB
Imports System.Data.SqlDbType

Imports bmBase

''' <summary>
''' Record for the ORDERI table. Besides the table fields reached through Item, it carries price
''' tiers, flags and stock held only in private fields of this object.
''' </summary>
Public Class ORDERI
    Inherits FitsData

    Public Sub New()
        MyBase.New("ORDERI")
    End Sub
    Public Sub New(ByVal pCnt As FitsConnection)
        MyBase.New("ORDERI", pCnt)
    End Sub
    Public Sub New(ByVal pRS As FitsRS)
        MyBase.New("ORDERI", pRS)
    End Sub

    ' 營業日期(xxxx/xx/xx)
    Public Property OPDate() As String
        Set(ByVal Value As String)
            Item("OPDate") = Value
        End Set
        Get
            Dim vTp As String
            ' Empty text, or text that IsDate rejects, returns "". Any other value is reformatted
            ' with bmBase.gCalendar.
            vTp = Item("OPDate")
            If vTp = "" Then Return ""
            If IsDate(vTp) = False Then Return ""
            Return Format(CVDate(vTp), bmBase.gCalendar)
        End Get
    End Property
    ''' <summary>
    ''' Returns the raw stored text, which may be empty or not a valid date.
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


    ' 訂單時間
    Public Property OrderTime() As String
        Set(ByVal Value As String)
            Item("OrderTime") = Value
        End Set
        Get
            Return Item("OrderTime")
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
            ' Val gives 0 for empty or non-numeric text. The result is rounded half to even into
            ' an Integer, so "4.5" gives 4, and a value above 2,147,483,647 throws.
            Return Val(Item("TblSeq"))
        End Get
    End Property

    ' 流水編號(桌號+標籤號)
    Public Property TypeNo() As Integer
        Set(ByVal Value As Integer)
            Item("TypeNo") = Value
        End Set
        Get
            Return Val(Item("TypeNo"))
        End Get
    End Property

    ' 標籤號
    Public Property ListNo() As Long
        Set(ByVal Value As Long)
            Item("ListNo") = Value
        End Set
        Get
            Return Val(Item("ListNo"))
        End Get
    End Property

    ' 品名
    Public Property ItemName() As String
        Set(ByVal Value As String)
            Item("ItemName") = Value
        End Set
        Get
            Return Item("ItemName")
        End Get
    End Property

    ' 項目類別(前置=默認及備註，商品及套餐=菜餚，後置=測試不傳)
    Public Property ItemType() As String
        Set(ByVal Value As String)
            Item("ItemType") = Value
        End Set
        Get
            Return Item("ItemType")
        End Get
    End Property

    ' 單價
    Public Property Price() As Decimal
        Set(ByVal Value As Decimal)
            Item("Price") = Value
        End Set
        Get
            ' Val stops at the first character it cannot read, so "1,000" gives 1. The Double
            ' result becomes Decimal.
            Return Val(Item("Price"))
        End Get
    End Property

    ' 數量
    Public Property Qty() As Decimal
        Set(ByVal Value As Decimal)
            Item("Qty") = Value
        End Set
        Get
            ' Qty alone is read through ValFS instead of Val, so its text is parsed differently
            ' from Price and Amt.
            Return ValFS(Item("Qty"))
        End Get
    End Property

    ' 金額
    Public Property Amt() As Decimal
        Set(ByVal Value As Decimal)
            Item("Amt") = Value
        End Set
        Get
            ' Amt is read from its own field and is never computed here from Price times Qty.
            ' Callers must keep the three values in step.
            Return Val(Item("Amt"))
        End Get
    End Property

    ' 加價配額(1~3)
    ' 計價方式(1=本別，2=時間)
    Public Property PriceType() As String
        Set(ByVal Value As String)
            ' The text is stored as given. No tier or pricing-mode value is checked here.
            Item("PriceType") = Value
        End Set
        Get
            Return Item("PriceType")
        End Get
    End Property

    ' 加價模式(差價$，數量$)
    Public Property PriceCap() As String
        Set(ByVal Value As String)
            Item("PriceCap") = Value
        End Set
        Get
            Return Item("PriceCap")
        End Get
    End Property

    ' 出單KPort
    Public Property KPort() As String
        Set(ByVal Value As String)
            Item("KPort") = Value
        End Set
        Get
            Return Item("KPort")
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

    ' 刪除註記(是:D)
    Public Property DelMark() As String
        Set(ByVal Value As String)
            ' Only the mark is stored. Nothing in this class skips rows marked "D", so readers
            ' must test DelMark themselves.
            Item("DelMark") = Value
        End Set
        Get
            Return Item("DelMark")
        End Get
    End Property

    ' 出單註記(A=已出單，C=已更正)
    Public Property KPMark() As String
        Set(ByVal Value As String)
            ' The mark is stored as given. No check limits it to A or C.
            Item("KPMark") = Value
        End Set
        Get
            Return Item("KPMark")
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

    ' 餐飲編號
    Public Property ItemCode() As String
        Set(ByVal Value As String)
            Item("ItemCode") = Value
        End Set
        Get
            Return Item("ItemCode")
        End Get
    End Property

    ' 打單人員編號
    Public Property OrderUserID() As String
        Set(ByVal Value As String)
            Item("OrderUserID") = Value
        End Set
        Get
            Return Item("OrderUserID")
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

    ' 冷熱註記(餐廳設定需傳遞時才有值)
    Public Property KSMark() As String
        Set(ByVal Value As String)
            Item("KSMark") = Value
        End Set
        Get
            Return Item("KSMark")
        End Get
    End Property

    ' 服務費註記(餐廳設定需傳遞時才有值)
    Public Property ServType() As String
        Set(ByVal Value As String)
            Item("ServType") = Value
        End Set
        Get
            Return Item("ServType")
        End Get
    End Property

    ' 參考出單別編號(APVIPIad使用)
    Public Property RefKPType() As String
        Set(ByVal Value As String)
            Item("RefKPType") = Value
        End Set
        Get
            Return Item("RefKPType")
        End Get
    End Property


    ''' <summary>
    ''' The three price tiers are private fields, not Item fields, so they are neither filled from a
    ''' FitsRS nor stored with the row. Each starts as Nothing and must be checked before use.
    ''' </summary>
    Private _Price1 As PriceObj = Nothing
    Public Property Price1() As PriceObj
        Get
            Return _Price1
        End Get
        Set(ByVal value As PriceObj)
            _Price1 = value
        End Set
    End Property

    Private _Price2 As PriceObj = Nothing
    Public Property Price2() As PriceObj
        Get
            Return _Price2
        End Get
        Set(ByVal value As PriceObj)
            _Price2 = value
        End Set
    End Property

    Private _Price3 As PriceObj = Nothing
    Public Property Price3() As PriceObj
        Get
            Return _Price3
        End Get
        Set(ByVal value As PriceObj)
            _Price3 = value
        End Set
    End Property

    ''' <summary>
    ''' CtrlFlag and ItemRemark start as "", but AvailQty starts as Nothing, so empty checks on them
    ''' differ.
    ''' </summary>
    Private _CtrlFlag As String = ""
    Public Property CtrlFlag() As String
        Get
            Return _CtrlFlag
        End Get
        Set(ByVal value As String)
            _CtrlFlag = value
        End Set
    End Property

    Private _ItemRemark As String = ""
    Public Property ItemRemark() As String
        Get
            Return _ItemRemark
        End Get
        Set(ByVal value As String)
            _ItemRemark = value
        End Set
    End Property

    ' 現有庫存
    Private _AvailQty As String
    ''' <summary>
    ''' Stock is kept as text, not as a number. Callers parse it, and an unset value is Nothing.
    ''' </summary>
    Public Property AvailQty() As String
        Get
            Return _AvailQty
        End Get
        Set(ByVal value As String)
            _AvailQty = value
        End Set
    End Property
End Class

''' <summary>
''' Plain holder for one price tier. It has no link to any table. Price defaults to 0 and PriceCap
''' to Nothing.
''' </summary>
Public Class PriceObj
    Private _PriceCap As String
    Public Property PriceCap() As String
        Get
            Return _PriceCap
        End Get
        Set(ByVal value As String)
            _PriceCap = value
        End Set
    End Property

    Private _Price As Decimal
    Public Property Price() As Decimal
        Get
            Return _Price
        End Get
        Set(ByVal value As Decimal)
            _Price = value
        End Set
    End Property
End Class
