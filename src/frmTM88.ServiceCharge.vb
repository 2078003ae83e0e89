' Computes the service charge for one order by totalling its ORDERI rows, splitting off amounts
' exempt from service and amounts to deduct, then applying a rate chosen by the table's TBLINFO
' type or a "+S" table-name suffix. Results come back through the ByRef parameters, and the
' function returns True only when both queries and the arithmetic finish. It reads the form fields
' mvCalcService, mvServiceRate and mvTakeOutNS, and it builds its queries in the shared vSQL
' string.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports ADODB
Imports C1.Win.C1FlexGrid


Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    Public Function CalcOrderService(ByVal pvOPDate As Object, ByVal pvOrderPID As Object, ByVal pvAreaNo As Object, ByVal pvTblNo As Object, ByVal pvTblName As Object, ByRef pvService As Object, ByRef pvOrderAmt As Object, ByRef pvDeductAmt As Object) As Object
        On Error GoTo ErrorHandler
        Dim vRS As FitsRS
        Dim vService As Integer
        Dim vPrice As Object, vAmt As Object
        Dim vItemType As Object
        ' These are Integer accumulators, so each Double amount added is rounded to a whole number
        ' on assignment.
        Dim vOrderAmt As Integer, vNSAmt As Integer, vDeductAmt As Integer
        Dim vRefKPType As Object
        Dim vRemark As Object
        Dim vServType As Object

        CalcOrderService = False
        vSQL = "SELECT * FROM ORDERI"
        ' An empty date selects rows whose OPDate is null; otherwise rows are filtered on
        ' OrderDate.
        If pvOPDate = "" Then
            vSQL = vSQL & "  Where OPDate Is Null"
        Else
            vSQL = vSQL & "  Where OrderDate = " & FitsDB.goFC.QuotDate(pvOPDate)
        End If
        vSQL = vSQL & "   AND ORDERPID = " & bmBase.QuotStr(pvOrderPID, False)
        vSQL = vSQL & " ORDER BY RNo "
        vRS = FitsDB.goFC.Execute(vSQL, 0)
        vNSAmt = 0
        vDeductAmt = 0
        vOrderAmt = 0
        Do While Not vRS.EOF
            vServType = ""
            vItemType = vRS("ItemType") & ""
            vPrice = Val(vRS("Price") & "")
            vAmt = Val(vRS("Amt") & "")
            vServType = vRS("ServType") & ""
            vRefKPType = vRS("RefKPType") & ""
            ' When the first two characters of Remark match the take-out text, the row counts as
            ' take-out whatever its ServType says.
            vRemark = Mid(vRS("Remark") & "", 1, 2)
            If vRemark = bmBase._T("外帶", "") Then
                vServType = bmBase._T("外帶", "")
            End If
            vOrderAmt = vOrderAmt + vAmt
            ' NI rows are both exempt and deducted, NM rows are deducted only, and the listed
            ' codes and IA are exempt only. Other rows are exempt only when mvTakeOutNS is "Y" and
            ' the area is 90 or above, the table is 0, or the row is take-out.
            Select Case vItemType
                Case "NI"
                    vNSAmt = vNSAmt + vAmt
                    vDeductAmt = vDeductAmt + vAmt
                Case "NM"
                    vDeductAmt = vDeductAmt + vAmt
                Case "NS", "SN", "SX", "AN", "TN"
                    vNSAmt = vNSAmt + vAmt
                Case "IA"
                    vNSAmt = vNSAmt + vAmt
                Case Else
                    If mvTakeOutNS = "Y" Then
                        If Val(pvAreaNo) >= 90 Or pvTblNo = 0 Then
                            vNSAmt = vNSAmt + vAmt
                        ElseIf vServType = bmBase._T("外帶", "") Then
                            vNSAmt = vNSAmt + vAmt
                        End If
                    End If
            End Select
            vRS.MoveNext()
        Loop
        vService = 0
        If mvCalcService = "Y" Then
            Dim vTblType As String
            vTblType = ""
            vSQL = "Select * From TBLINFO"
            vSQL = vSQL & " WHERE TblName = " & bmBase.QuotStr(pvTblName, False)
            vSQL = vSQL & "   AND AreaNo = " & Val(pvAreaNo)
            vRS = FitsDB.goFC.Execute(vSQL, 0)
            If Not vRS.EOF Then
                vTblType = vRS("TblType") & ""
            End If
            Select Case vTblType
                Case "DS"
                    ' Int(x + 0.5) rounds half up. For example, an order of 1000 with 200 exempt
                    ' at rate 10 gives 800*10*2/100 + 0.5 = 160.5, which becomes 160.
                    vService = Int((vOrderAmt - vNSAmt) * Val(mvServiceRate) * 2 / 100 + 0.5)
                Case "NS"
                    vService = 0
                Case "BX"
                    ' BX tables use a fixed 15 percent and ignore mvServiceRate.
                    vService = Int((vOrderAmt - vNSAmt) * 15 / 100 + 0.5)
                Case Else
                    If bmBase.RightFS(pvTblName, 2) = "+S" Then
                        vService = Int((vOrderAmt - vNSAmt) * Val(mvServiceRate) * 2 / 100 + 0.5)
                    Else
                        vService = Int((vOrderAmt - vNSAmt) * Val(mvServiceRate) / 100 + 0.5)
                    End If
            End Select
        Else
            ' Without mvCalcService, only "+S" tables are charged, at the single rate.
            If VB.Right(pvTblName, 2) = "+S" Then
                vService = Int((vOrderAmt - vNSAmt) * Val(mvServiceRate) / 100 + 0.5)
            Else
                vService = 0
            End If
        End If

        pvService = vService
        ' Service is based on vOrderAmt less vNSAmt, so NM rows, which are deducted but not
        ' exempt, still attract service.
        pvOrderAmt = vOrderAmt - vDeductAmt
        pvDeductAmt = vDeductAmt
        CalcOrderService = True

ExitPrc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ' On error the function stays False and the ByRef outputs are not assigned.
        bmBase.ErrorProc("frmTM88II_CalcOrderService")
        Resume ExitPrc
        Resume Next
        Exit Function

    End Function

End Class
