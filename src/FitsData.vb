Option Strict Off
Option Explicit On

''' <summary>
''' Base of the record classes (ORDERH, ORDERI, OCHECK, INVOICE, InvE, MENUITEM, M_CHECK, VCardLog,
''' VIPPointI, xxPARAM): the fields of one row of table psTableName kept by column name (letter
''' case ignored), plus the columns every such table has (RNo, Remark, UserID, FileDate, UpdDate).
''' </summary>
Public Class FitsData
    Private mvTable As String
    Private mvCnt As FitsConnection
    Private mvItems As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    ' True once the caller has set RNo itself: AddNew then rewrites that row.
    Private mbRNoSet As Boolean

    Public Sub New(ByVal psTableName As String)
        mvTable = psTableName
    End Sub

    Public Sub New(ByVal psTableName As String, ByVal pCnt As FitsConnection)
        mvTable = psTableName
        mvCnt = pCnt
    End Sub

    ''' <summary>Filled from the current row of pRS (nothing when pRS is at EOF).</summary>
    Public Sub New(ByVal psTableName As String, ByVal pRS As FitsRS)
        Dim liCol As Integer
        mvTable = psTableName
        If pRS.EOF Then Exit Sub
        For liCol = 0 To pRS.FieldCount - 1
            mvItems(pRS.FieldName(liCol)) = pRS(liCol)
        Next
    End Sub

    ''' <summary>The field's value; "" for a field never set.</summary>
    Default Public Property Item(ByVal psField As String) As Object
        Get
            Dim lvValue As Object = Nothing
            If mvItems.TryGetValue(psField, lvValue) AndAlso lvValue IsNot Nothing Then Return lvValue
            Return ""
        End Get
        Set(ByVal value As Object)
            mvItems(psField) = value
            If String.Compare(psField, "RNo", True) = 0 Then mbRNoSet = True
        End Set
    End Property

    Public Property Remark As String
        Get
            Return Item("Remark")
        End Get
        Set(ByVal value As String)
            Item("Remark") = value
        End Set
    End Property

    Public Property UserID As String
        Get
            Return Item("UserID")
        End Get
        Set(ByVal value As String)
            Item("UserID") = value
        End Set
    End Property

    Public Property FileDate As String
        Get
            Return Item("FileDate")
        End Get
        Set(ByVal value As String)
            Item("FileDate") = value
        End Set
    End Property

    Public Property UpdDate As String
        Get
            Return Item("UpdDate")
        End Get
        Set(ByVal value As String)
            Item("UpdDate") = value
        End Set
    End Property

    Public Property RNo As Integer
        Get
            Return Val(Item("RNo"))
        End Get
        Set(ByVal value As Integer)
            Item("RNo") = value
        End Set
    End Property

    ''' <summary>
    ''' VB's Format. The subclasses call Format(CVDate(..), gCalendar) in files that import
    ''' System.Data.SqlDbType, whose inherited [Enum].Format would otherwise take the call.
    ''' </summary>
    Protected Shared Function Format(ByVal pvValue As Object, ByVal psFormat As String) As String
        Return Microsoft.VisualBasic.Strings.Format(pvValue, psFormat)
    End Function

    ''' <summary>
    ''' Writes the fields set (all but RNo) as a new row of the table and puts the row's new RNo in
    ''' RNo. "" goes as NULL to a date or number column (an open OPDate stays NULL); fields never
    ''' set take the column defaults. When the caller set RNo itself and that row exists, the row
    ''' is rewritten instead. False when the database refuses the row (logged).
    ''' </summary>
    Public Function AddNew(ByVal pCnt As FitsConnection) As Boolean
        On Error GoTo ErrHand
        Dim loCols As FitsRS
        Dim lvValues As New List(Of Object)
        Dim lvValue As Object
        Dim lsCols As String = ""
        Dim lsParams As String = ""
        Dim lsSet As String = ""
        Dim liCol, liCount As Integer

        AddNew = False
        If pCnt Is Nothing Then pCnt = mvCnt
        loCols = pCnt.Execute("SELECT * FROM " & mvTable & " WHERE 1 <> 1")
        For Each lvItem As KeyValuePair(Of String, Object) In mvItems
            If String.Compare(lvItem.Key, "RNo", True) = 0 Then Continue For
            lvValue = lvItem.Value
            liCol = loCols.IndexOf(lvItem.Key)
            If liCol >= 0 AndAlso loCols.DataType(liCol) <> FitsDataType.Text AndAlso Trim(lvValue & "") = "" Then lvValue = Nothing
            lsCols &= ", " & lvItem.Key
            lsParams &= ", @p" & lvValues.Count
            lsSet &= ", " & lvItem.Key & " = @p" & lvValues.Count
            lvValues.Add(lvValue)
        Next

        If mbRNoSet AndAlso RNo > 0 AndAlso lvValues.Count > 0 Then
            lvValues.Add(RNo)
            pCnt.Run("UPDATE " & mvTable & " SET " & Mid(lsSet, 3) & " WHERE RNo = @p" & (lvValues.Count - 1), liCount, lvValues.ToArray())
            lvValues.RemoveAt(lvValues.Count - 1)
            If liCount > 0 Then
                mbRNoSet = False
                AddNew = True
                Exit Function
            End If
        End If

        If lvValues.Count = 0 Then
            mvItems("RNo") = Val(pCnt.Execute("INSERT INTO " & mvTable & " DEFAULT VALUES RETURNING RNo")(0))
        Else
            mvItems("RNo") = Val(pCnt.Run("INSERT INTO " & mvTable & " (" & Mid(lsCols, 3) & ") VALUES (" & Mid(lsParams, 3) & ") RETURNING RNo", 0, lvValues.ToArray())(0))
        End If
        mbRNoSet = False
        AddNew = True
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("FitsData_AddNew", mvTable & ": " & Err.Description)
        Resume EndFunc
    End Function

End Class
