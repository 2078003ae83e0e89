Public Class InvE
    Inherits FitsData

    Public Sub New()
        MyBase.New("InvE")
    End Sub

    Public Sub New(ByVal pCnt As FitsConnection)
        MyBase.New("InvE", pCnt)
    End Sub

    Public Sub New(ByVal pRS As FitsRS)
        MyBase.New("InvE", pRS)
    End Sub

    Public Property OPDate() As String
        Get
            Dim lsDate As String
            lsDate = Me.Item("OPDate")
            If lsDate = "" Then Return "" : Exit Property
            If IsDate(lsDate) = False Then Return "" : Exit Property
            Return Format(CVDate(lsDate), gCalendar)
            Exit Property
        End Get
        Set(ByVal value As String)
            Me.Item("OPDate") = value
        End Set
    End Property
    Public Function GetOPDate() As String
        Return Me.Item("OPDate")
    End Function

    Public Property InvNo() As String
        Get
            Return Me.Item("InvNo")
        End Get
        Set(ByVal value As String)
            Me.Item("InvNo") = value
        End Set
    End Property

    Public Property ListNo() As Long
        Get
            Return Val(Me.Item("ListNo"))
        End Get
        Set(ByVal value As Long)
            Me.Item("ListNo") = value
        End Set
    End Property

    Public Property LineType() As String
        Get
            Return Me.Item("LineType")
        End Get
        Set(ByVal value As String)
            Me.Item("LineType") = value
        End Set
    End Property
    Public Property LineText() As String
        Get
            Return Me.Item("LineText")
        End Get
        Set(ByVal value As String)
            Me.Item("LineText") = value
        End Set
    End Property
    Public Property POSID() As String
        Get
            Return Me.Item("POSID")
        End Get
        Set(ByVal value As String)
            Me.Item("POSID") = value
        End Set
    End Property
    Public Property StoreID() As String
        Get
            Return Me.Item("StoreID")
        End Get
        Set(ByVal value As String)
            Me.Item("StoreID") = value
        End Set
    End Property
End Class
Public Class INVOICE
    Inherits FitsData

    Public Sub New()
        MyBase.New("INVOICE")
    End Sub

    Public Sub New(ByVal pCnt As FitsConnection)
        MyBase.New("INVOICE", pCnt)
    End Sub

    Public Sub New(ByVal pRS As FitsRS)
        MyBase.New("INVOICE", pRS)
    End Sub

    Public Property OPDate() As String
        Get
            Dim lsDate As String
            lsDate = Me.Item("OPDate")
            If lsDate = "" Then Return "" : Exit Property
            If IsDate(lsDate) = False Then Return "" : Exit Property
            Return Format(CVDate(lsDate), gCalendar)
            Exit Property
        End Get
        Set(ByVal value As String)
            Me.Item("OPDate") = value
        End Set
    End Property
    Public Function GetOPDate() As String
        Return Me.Item("OPDate")
    End Function

    Public Property CheckNo() As String
        Get
            Return Me.Item("CheckNo")
        End Get
        Set(ByVal value As String)
            Me.Item("CheckNo") = value
        End Set
    End Property

    Public Property InvMonth() As String
        Get
            Return Me.Item("InvMonth")
        End Get
        Set(ByVal value As String)
            Me.Item("InvMonth") = value
        End Set
    End Property
    Public Property InvDate() As String
        Get
            Dim lsDate As String
            lsDate = Me.Item("InvDate")
            If lsDate = "" Then Return "" : Exit Property
            If IsDate(lsDate) = False Then Return "" : Exit Property
            Return Format(CVDate(lsDate), gCalendar)
            Exit Property
        End Get
        Set(ByVal value As String)
            Me.Item("InvDate") = value
        End Set
    End Property
    Public Function GetInvDate() As String
        Return Me.Item("InvDate")
    End Function

    Public Property InvType() As String
        Get
            Return Me.Item("InvType")
        End Get
        Set(ByVal value As String)
            Me.Item("InvType") = value
        End Set
    End Property
    Public Property InvNo() As String
        Get
            Return Me.Item("InvNo")
        End Get
        Set(ByVal value As String)
            Me.Item("InvNo") = value
        End Set
    End Property
    Public Property BNo() As String
        Get
            Return Me.Item("BNo")
        End Get
        Set(ByVal value As String)
            Me.Item("BNo") = value
        End Set
    End Property
    Public Property SCharge() As Decimal
        Get
            Return Val(Me.Item("SCharge"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("SCharge") = value
        End Set
    End Property
    Public Property InvAmt() As Decimal
        Get
            Return Val(Me.Item("InvAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("InvAmt") = value
        End Set
    End Property
    Public Property DelMark() As String
        Get
            Return Me.Item("DelMark")
        End Get
        Set(ByVal value As String)
            Me.Item("DelMark") = value
        End Set
    End Property
    Public Property POSID() As String
        Get
            Return Me.Item("POSID")
        End Get
        Set(ByVal value As String)
            Me.Item("POSID") = value
        End Set
    End Property
    Public Property StoreID() As String
        Get
            Return Me.Item("StoreID")
        End Get
        Set(ByVal value As String)
            Me.Item("StoreID") = value
        End Set
    End Property
    Public Property CardType() As String
        Get
            Return Me.Item("CardType")
        End Get
        Set(ByVal value As String)
            Me.Item("CardType") = value
        End Set
    End Property
End Class
Public Class M_CHECK
    Inherits FitsData

    Public Sub New()
        MyBase.New("M_CHECK")
    End Sub

    Public Sub New(ByVal pCnt As FitsConnection)
        MyBase.New("M_CHECK", pCnt)
    End Sub

    Public Sub New(ByVal pRS As FitsRS)
        MyBase.New("M_CHECK", pRS)
    End Sub

    Public Property OPDate() As String
        Get
            Dim lsDate As String
            lsDate = Me.Item("OPDate")
            If lsDate = "" Then Return "" : Exit Property
            If IsDate(lsDate) = False Then Return "" : Exit Property
            Return Format(CVDate(lsDate), gCalendar)
            Exit Property
        End Get
        Set(ByVal value As String)
            Me.Item("OPDate") = value
        End Set
    End Property
    Public Function GetOPDate() As String
        Return Me.Item("OPDate")
    End Function

    Public Property CustTotal() As Integer
        Get
            Return Val(Me.Item("CustTotal"))
        End Get
        Set(ByVal value As Integer)
            Me.Item("CustTotal") = value
        End Set
    End Property

    Public Property OrderAmt() As Decimal
        Get
            Return Val(Me.Item("OrderAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("OrderAmt") = value
        End Set
    End Property
    Public Property Service() As Decimal
        Get
            Return Val(Me.Item("Service"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Service") = value
        End Set
    End Property
    Public Property Tax() As Decimal
        Get
            Return Val(Me.Item("Tax"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Tax") = value
        End Set
    End Property
    Public Property Discount() As Decimal
        Get
            Return Val(Me.Item("Discount"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Discount") = value
        End Set
    End Property
    Public Property CheckAmt() As Decimal
        Get
            Return Val(Me.Item("CheckAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("CheckAmt") = value
        End Set
    End Property
    Public Property CashAmt() As Decimal
        Get
            Return Val(Me.Item("CashAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("CashAmt") = value
        End Set
    End Property
    Public Property CardAmt() As Decimal
        Get
            Return Val(Me.Item("CardAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("CardAmt") = value
        End Set
    End Property
    Public Property SignAmt() As Decimal
        Get
            Return Val(Me.Item("SignAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("SignAmt") = value
        End Set
    End Property
    Public Property PPayAmt() As Decimal
        Get
            Return Val(Me.Item("PPayAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("PPayAmt") = value
        End Set
    End Property
    Public Property OtherAmt() As Decimal
        Get
            Return Val(Me.Item("OtherAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("OtherAmt") = value
        End Set
    End Property
    Public Property POSID() As String
        Get
            Return Me.Item("POSID")
        End Get
        Set(ByVal value As String)
            Me.Item("POSID") = value
        End Set
    End Property
    Public Property StoreID() As String
        Get
            Return Me.Item("StoreID")
        End Get
        Set(ByVal value As String)
            Me.Item("StoreID") = value
        End Set
    End Property
End Class
Public Class MENUITEM
    Inherits FitsData
    Public Const C_ITEMPRICEOFF As Decimal = 0.01D

    Public Sub New()
        MyBase.New("MENUITEM")
    End Sub

    Public Sub New(ByVal pCnt As FitsConnection)
        MyBase.New("MENUITEM", pCnt)
    End Sub

    Public Sub New(ByVal pRS As FitsRS)
        MyBase.New("MENUITEM", pRS)
    End Sub

    Public Property TypeNo() As Integer
        Get
            Return Val(Me.Item("TypeNo"))
        End Get
        Set(ByVal value As Integer)
            Me.Item("TypeNo") = value
        End Set
    End Property
    Public Property ItemNo() As Long
        Get
            Return Val(Me.Item("ItemNo"))
        End Get
        Set(ByVal value As Long)
            Me.Item("ItemNo") = value
        End Set
    End Property
    Public Property ItemName() As String
        Get
            Return Me.Item("ItemName")
        End Get
        Set(ByVal value As String)
            Me.Item("ItemName") = value
        End Set
    End Property
    Public Property ItemType() As String
        Get
            Return Me.Item("ItemType")
        End Get
        Set(ByVal value As String)
            Me.Item("ItemType") = value
        End Set
    End Property
    Public Property Price1() As Decimal
        Get
            Return Val(Me.Item("Price1"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Price1") = value
        End Set
    End Property
    Public Property Price2() As Decimal
        Get
            Return Val(Me.Item("Price2"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Price2") = value
        End Set
    End Property
    Public Property Price3() As Decimal
        Get
            Return Val(Me.Item("Price3"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Price3") = value
        End Set
    End Property
    Public Property KPtype() As String
        Get
            Return Me.Item("KPtype")
        End Get
        Set(ByVal value As String)
            Me.Item("KPtype") = value
        End Set
    End Property
    Public Property OpenCode() As String
        Get
            Return Me.Item("OpenCode")
        End Get
        Set(ByVal value As String)
            Me.Item("OpenCode") = value
        End Set
    End Property
    Public Property ImgFile() As String
        Get
            Return Me.Item("ImgFile")
        End Get
        Set(ByVal value As String)
            Me.Item("ImgFile") = value
        End Set
    End Property
    Public Property ItemCode() As String
        Get
            Return Me.Item("ItemCode")
        End Get
        Set(ByVal value As String)
            Me.Item("ItemCode") = value
        End Set
    End Property
    Public Property AvailQty() As Long
        Get
            Return Val(Me.Item("AvailQty"))
        End Get
        Set(ByVal value As Long)
            Me.Item("AvailQty") = value
        End Set
    End Property
    Public Property AvailTime() As String
        Get
            Return Me.Item("AvailTime")
        End Get
        Set(ByVal value As String)
            Me.Item("AvailTime") = value
        End Set
    End Property
    Public Property CtrlFlag() As String
        Get
            Return Me.Item("CtrlFlag")
        End Get
        Set(ByVal value As String)
            Me.Item("CtrlFlag") = value
        End Set
    End Property
    Public Property Price4() As Decimal
        Get
            Return Val(Me.Item("Price4"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Price4") = value
        End Set
    End Property
    Public Property Price5() As Decimal
        Get
            Return Val(Me.Item("Price5"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Price5") = value
        End Set
    End Property
End Class
Public Class OCHECK
    Inherits FitsData

    Public Sub New()
        MyBase.New("OCHECK")
    End Sub

    Public Sub New(ByVal pCnt As FitsConnection)
        MyBase.New("OCHECK", pCnt)
    End Sub

    Public Sub New(ByVal pRS As FitsRS)
        MyBase.New("OCHECK", pRS)
    End Sub

    Public Property OPDate() As String
        Get
            Dim lsDate As String
            lsDate = Me.Item("OPDate")
            If lsDate = "" Then Return "" : Exit Property
            If IsDate(lsDate) = False Then Return "" : Exit Property
            Return Format(CVDate(lsDate), gCalendar)
            Exit Property
        End Get
        Set(ByVal value As String)
            Me.Item("OPDate") = value
        End Set
    End Property
    Public Function GetOPDate() As String
        Return Me.Item("OPDate")
    End Function

    Public Property CheckDate() As String
        Get
            Dim lsDate As String
            lsDate = Me.Item("CheckDate")
            If lsDate = "" Then Return "" : Exit Property
            If IsDate(lsDate) = False Then Return "" : Exit Property
            Return Format(CVDate(lsDate), gCalendar)
            Exit Property
        End Get
        Set(ByVal value As String)
            Me.Item("CheckDate") = value
        End Set
    End Property
    Public Function GetCheckDate() As String
        Return Me.Item("CheckDate")
    End Function

    Public Property ShiftID() As String
        Get
            Return Me.Item("ShiftID")
        End Get
        Set(ByVal value As String)
            Me.Item("ShiftID") = value
        End Set
    End Property
    Public Property ShiftName() As String
        Get
            Return Me.Item("ShiftName")
        End Get
        Set(ByVal value As String)
            Me.Item("ShiftName") = value
        End Set
    End Property

    Public Property CheckNo() As String
        Get
            Return Me.Item("CheckNo")
        End Get
        Set(ByVal value As String)
            Me.Item("CheckNo") = value
        End Set
    End Property

    Public Property BillTime() As String
        Get
            Return Me.Item("BillTime")
        End Get
        Set(ByVal value As String)
            Me.Item("BillTime") = value
        End Set
    End Property

    Public Property OrderAmt() As Decimal
        Get
            Return Val(Me.Item("OrderAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("OrderAmt") = value
        End Set
    End Property
    Public Property Service() As Decimal
        Get
            Return Val(Me.Item("Service"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Service") = value
        End Set
    End Property
    Public Property Discount() As Decimal
        Get
            Return Val(Me.Item("Discount"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Discount") = value
        End Set
    End Property
    Public Property Tax() As Decimal
        Get
            Return Val(Me.Item("Tax"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("Tax") = value
        End Set
    End Property
    Public Property CheckAmt() As Decimal
        Get
            Return Val(Me.Item("CheckAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("CheckAmt") = value
        End Set
    End Property
    Public Property CashAmt() As Decimal
        Get
            Return Val(Me.Item("CashAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("CashAmt") = value
        End Set
    End Property

    Public Property PayType() As String
        Get
            Return Me.Item("PayType")
        End Get
        Set(ByVal value As String)
            Me.Item("PayType") = value
        End Set
    End Property
    Public Property CustNo() As String
        Get
            Return Me.Item("CustNo")
        End Get
        Set(ByVal value As String)
            Me.Item("CustNo") = value
        End Set
    End Property
    Public Property VIPNO() As String
        Get
            Return Me.Item("VIPNO")
        End Get
        Set(ByVal value As String)
            Me.Item("VIPNO") = value
        End Set
    End Property
    Public Property CustTotal() As Integer
        Get
            Return Val(Me.Item("CustTotal"))
        End Get
        Set(ByVal value As Integer)
            Me.Item("CustTotal") = value
        End Set
    End Property

    Public Property CustCount01() As Long
        Get
            Return Val(Me.Item("CustCount01"))
        End Get
        Set(ByVal value As Long)
            Me.Item("CustCount01") = value
        End Set
    End Property
    Public Property CustCount02() As Long
        Get
            Return Val(Me.Item("CustCount02"))
        End Get
        Set(ByVal value As Long)
            Me.Item("CustCount02") = value
        End Set
    End Property
    Public Property CustCount03() As Long
        Get
            Return Val(Me.Item("CustCount03"))
        End Get
        Set(ByVal value As Long)
            Me.Item("CustCount03") = value
        End Set
    End Property
    Public Property CustCount04() As Long
        Get
            Return Val(Me.Item("CustCount04"))
        End Get
        Set(ByVal value As Long)
            Me.Item("CustCount04") = value
        End Set
    End Property

    Public Property ServID() As String
        Get
            Return Me.Item("ServID")
        End Get
        Set(ByVal value As String)
            Me.Item("ServID") = value
        End Set
    End Property

    Public Property POSID() As String
        Get
            Return Me.Item("POSID")
        End Get
        Set(ByVal value As String)
            Me.Item("POSID") = value
        End Set
    End Property
    Public Property DelMark() As String
        Get
            Return Me.Item("DelMark")
        End Get
        Set(ByVal value As String)
            Me.Item("DelMark") = value
        End Set
    End Property
    Public Property StoreID() As String
        Get
            Return Me.Item("StoreID")
        End Get
        Set(ByVal value As String)
            Me.Item("StoreID") = value
        End Set
    End Property

    Public Property RoomAmt() As Decimal
        Get
            Return Val(Me.Item("RoomAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("RoomAmt") = value
        End Set
    End Property
    Public Property MiscAmt() As Decimal
        Get
            Return Val(Me.Item("MiscAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("MiscAmt") = value
        End Set
    End Property
    Public Property DeductAmt() As Decimal
        Get
            Return Val(Me.Item("DeductAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("DeductAmt") = value
        End Set
    End Property
    Public Property PayAmt1() As Decimal
        Get
            Return Val(Me.Item("PayAmt1"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("PayAmt1") = value
        End Set
    End Property
    Public Property PayAmt2() As Decimal
        Get
            Return Val(Me.Item("PayAmt2"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("PayAmt2") = value
        End Set
    End Property
    Public Property PayAmt3() As Decimal
        Get
            Return Val(Me.Item("PayAmt3"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("PayAmt3") = value
        End Set
    End Property
    Public Property PayAmt4() As Decimal
        Get
            Return Val(Me.Item("PayAmt4"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("PayAmt4") = value
        End Set
    End Property
    Public Property DOAmt() As Decimal
        Get
            Return Val(Me.Item("DOAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("DOAmt") = value
        End Set
    End Property
    Public Property PrePayAmt() As Decimal
        Get
            Return Val(Me.Item("PrePayAmt"))
        End Get
        Set(ByVal value As Decimal)
            Me.Item("PrePayAmt") = value
        End Set
    End Property

End Class
