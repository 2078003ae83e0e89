Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' Preview window of a report built on vsp: the pages on one tab, and on the other the grid
''' copy of the printed lines that the callers add with AddFGLine. 列印 prints the document.
''' </summary>
Public Class frmVSPBlank
    Inherits System.Windows.Forms.Form

    Public vsp As AxVSPrinter8Lib.AxVSPrinter
    ''' <summary>Program id of the report, shown in the title bar.</summary>
    Public fvProgID As String = ""
    Private mvHeader As String = ""
    Private fgLine As DataGridView
    Private WithEvents cmdPrint As Button
    Private WithEvents cmdExit As Button

    Public Sub New()
        Dim loTab As New TabControl
        Dim loPage As TabPage
        Dim loBar As New Panel

        vsp = New AxVSPrinter8Lib.AxVSPrinter
        vsp.Name = "vsp"
        vsp.Dock = DockStyle.Fill
        fgLine = New DataGridView
        fgLine.Dock = DockStyle.Fill
        fgLine.ReadOnly = True
        fgLine.AllowUserToAddRows = False
        fgLine.RowHeadersVisible = False
        cmdPrint = New Button
        cmdPrint.Name = "cmdPrint"
        cmdPrint.Text = _T("列印", "")
        cmdPrint.SetBounds(8, 6, 90, 28)
        cmdExit = New Button
        cmdExit.Name = "cmdExit"
        cmdExit.Text = _T("離開", "")
        cmdExit.SetBounds(106, 6, 90, 28)
        loBar.Dock = DockStyle.Bottom
        loBar.Height = 40
        loBar.Controls.Add(cmdPrint)
        loBar.Controls.Add(cmdExit)

        loTab.Dock = DockStyle.Fill
        loPage = New TabPage(_T("預覽", ""))
        loPage.Controls.Add(vsp)
        loTab.TabPages.Add(loPage)
        loPage = New TabPage(_T("明細", ""))
        loPage.Controls.Add(fgLine)
        loTab.TabPages.Add(loPage)
        Controls.Add(loTab)
        Controls.Add(loBar)

        Size = New Size(820, 640)
        StartPosition = FormStartPosition.CenterScreen
        ResetPage(1)
    End Sub

    ''' <summary>Report title: the window title and the document name of the print job.</summary>
    Public Property fvHeader As String
        Get
            Return mvHeader
        End Get
        Set(ByVal value As String)
            mvHeader = value & ""
            vsp.DocName = mvHeader
        End Set
    End Property

    ''' <summary>
    ''' Empties the grid copy and gives it piValue columns (the widest table of the report).
    ''' psX is passed as "" by every caller.
    ''' </summary>
    Public Sub ResetPage(ByVal piValue As Integer, Optional ByVal psX As String = "")
        fgLine.Rows.Clear()
        fgLine.ColumnCount = Math.Max(1, piValue)
    End Sub

    ''' <summary>
    ''' Adds a printed line to the grid copy: the text of a Paragraph in the first cell, or the
    ''' rows of an AddTable string split at vsp.TableSep. No argument adds an empty row.
    ''' </summary>
    Public Sub AddFGLine(Optional ByVal psLine As String = "")
        Dim lsSep As String = If(Len(vsp.TableSep) >= 2, vsp.TableSep, "|;")
        Dim lvCells() As String

        For Each lsRow As String In (psLine & "").TrimEnd(lsSep(1)).Split(lsSep(1))
            lvCells = lsRow.Split(lsSep(0))
            If fgLine.ColumnCount < lvCells.Length Then fgLine.ColumnCount = lvCells.Length
            fgLine.Rows.Add(lvCells)
        Next
    End Sub

    ''' <summary>
    ''' True when psPrinter is a known printer: listed by Windows, or named in printers.lst (one
    ''' name a line) in the folder where vsp writes what it prints (AP7_PRINT_DIR, default the
    ''' folder print under the current one).
    ''' </summary>
    Public Shared Function IsPrinterInstalled(ByVal psPrinter As String) As Boolean
        On Error GoTo ErrHand
        Dim lsDir As String
        Dim lsFile As String

        IsPrinterInstalled = False
        If psPrinter & "" = "" Then GoTo EndFunc
        lsDir = Environ("AP7_PRINT_DIR")
        If lsDir = "" Then lsDir = Path.Combine(CurDir(), "print")
        lsFile = Path.Combine(lsDir, "printers.lst")
        If File.Exists(lsFile) Then
            For Each lsName As String In File.ReadAllLines(lsFile)
                If String.Equals(Trim(lsName), psPrinter, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        End If
        For Each lsName As String In Printing.PrinterSettings.InstalledPrinters
            If String.Equals(lsName, psPrinter, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("frmVSPBlank_IsPrinterInstalled", psPrinter)
        Resume EndFunc
    End Function

    Private Sub frmVSPBlank_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Me.Text = Trim(fvProgID & " " & mvHeader)
    End Sub

    Private Sub cmdPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPrint.Click
        On Error GoTo ErrHand
        vsp.PrintDoc()
EndSub:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("frmVSPBlank_cmdPrint_Click")
        Resume EndSub
    End Sub

    Private Sub cmdExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdExit.Click
        Me.Close()
    End Sub

End Class
