' Stands in for the VSPrinter 8 ActiveX control (AxVSPrinter8Lib.AxVSPrinter and the VSPrinter8Lib
' enums). It keeps the document the code builds (text, tables, lines and pictures on pages, all
' positions in twips), paints it when shown as a preview, and prints it as UTF-8 text: one file
' per document, named after DocName and the time, in the print folder given by the environment
' variable AP7_PRINT_DIR (default: the folder "print" under the current directory).
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Text

Namespace VSPrinter8Lib

    ''' <summary>The library's values; the Baseline and vs* names are ones the code also uses.</summary>
    Public Enum TextAlignSettings
        taLeftTop = 0
        taCenterTop = 1
        taRightTop = 2
        taLeftBottom = 3
        taCenterBottom = 4
        taRightBottom = 5
        taLeftMiddle = 6
        taCenterMiddle = 7
        taRightMiddle = 8
        taJustTop = 9
        taJustBottom = 10
        taJustMiddle = 11
        taLeftBaseline = 12
        taCenterBaseline = 13
        taRightBaseline = 14
        vsTextAlignLeftTop = 0
    End Enum

    Public Enum TableBorderSettings
        tbNone = 0
        tbBottom = 1
        tbTop = 2
        tbTopBottom = 3
        tbBox = 4
        tbColumns = 5
        tbColTopBottom = 6
        tbAll = 7
        tbBoxRows = 8
        tbBoxColumns = 9
        tbBelowHeader = 10
        tbRows = 11
        vsTableBorderNone = 0
        vsTableBorderBox = 4
    End Enum

    Public Enum OrientationSettings
        orPortrait = 0
        orLandscape = 1
    End Enum

End Namespace

''' <summary>Unqualified names used by frmTM88.Bill.vb.</summary>
Public Module VSPrintConstants
    Public Const tbNone As VSPrinter8Lib.TableBorderSettings = VSPrinter8Lib.TableBorderSettings.tbNone
    Public Const tbBoxOut As VSPrinter8Lib.TableBorderSettings = VSPrinter8Lib.TableBorderSettings.tbBox
    Public Const tbAllBorders As VSPrinter8Lib.TableBorderSettings = VSPrinter8Lib.TableBorderSettings.tbAll
    Public Const taCenterBaseline As VSPrinter8Lib.TextAlignSettings = VSPrinter8Lib.TextAlignSettings.taCenterBaseline
End Module

Namespace AxVSPrinter8Lib

    Public Class AxVSPrinter
        Inherits Control
        Implements ISupportInitialize

        ' One item on a page, in twips. Kind: T text, L line, F shaded box, P picture.
        Private Class DocOp
            Public Kind As Char
            Public X, Y, X2, Y2, W As Double
            Public Align As Integer
            Public Text As String
            Public FontName As String
            Public FontSize As Single
            Public FontBold As Boolean
            Public Color As Color
            Public Image As Image
            Public IsRule As Boolean
        End Class

        ' Border parts per TableBorderSettings value: T top, B bottom, S sides, C inner columns,
        ' R lines between rows, H line below the header.
        Private Shared ReadOnly mvBorders() As String = {"", "B", "T", "TB", "TBS", "C", "CTB", "TBSCR", "TBSR", "TBSC", "H", "R"}
        Private Const TwipsPerChar As Double = 120
        Private Const CellPadX As Double = 50
        Private Const CellPadY As Double = 30
        Private Shared ReadOnly mvFonts As New Dictionary(Of String, Font)
        Private Shared ReadOnly mvMeasure As Graphics = Graphics.FromImage(New Bitmap(1, 1))
        Private Shared ReadOnly mvFormat As StringFormat = MakeFormat()

        Private ReadOnly mvPages As New List(Of List(Of DocOp))
        Private mvCurX, mvCurY As Double
        Private mbMidLine As Boolean        ' text already stands on the current line
        Private mvCol As Short = 1
        Private mvColumns As Short = 1
        Private mbInTable As Boolean        ' the last thing added was a table (Append continues it)
        Private mbRowOnPage As Boolean      ' that table has a row on the current page/column
        Private mbAfterHeader As Boolean
        Private mvBottom As DocOp           ' bottom border of that table, moved down by appended rows
        Private mvPicture As Image
        Private mvScroll As Integer

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            BackColor = Color.Gray
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>The designer's saved state; nothing in it is used.</summary>
        Public Property OcxState As AxHost.State

        Public Property MarginLeft As Double = 1440
        Public Property MarginRight As Double = 1440
        Public Property MarginTop As Double = 1440
        Public Property MarginBottom As Double = 1440
        ''' <summary>Percent of the font's line height.</summary>
        Public Property LineSpacing As Double = 100
        Public Property SpaceBefore As Double
        Public Property ColumnSpacing As Double = 180
        Public Property X1 As Double
        Public Property Y1 As Double
        Public Property X2 As Double
        Public Property Y2 As Double
        Public Property FontName As String = "Arial"
        Public Property FontSize As Single = 10
        Public Property FontBold As Boolean
        Public Property TextColor As Color = Color.Black
        Public Property PenColor As Color = Color.Black
        Public Property TextAlign As VSPrinter8Lib.TextAlignSettings
        Public Property TableBorder As VSPrinter8Lib.TableBorderSettings = VSPrinter8Lib.TableBorderSettings.tbAll
        Public Property Orientation As VSPrinter8Lib.OrientationSettings
        ''' <summary>Column separator then row separator of AddTable strings.</summary>
        Public Property TableSep As String = "|;"
        ''' <summary>Printer name; only kept and written into the printed file.</summary>
        Public Property Device As String = ""
        Public Property DocName As String = ""
        ''' <summary>True: EndDoc keeps the document for the preview and PrintDoc. False: EndDoc prints.</summary>
        Public Property Preview As Boolean = True
        Public Property PhysicalPage As Boolean
        Public Property AbortWindow As Boolean

        ''' <summary>Text ending in a line break.</summary>
        Public WriteOnly Property Paragraph As String
            Set(value As String)
                AddText(value, True)
            End Set
        End Property

        ''' <summary>Text at the cursor, without a line break (VSPrinter's Text).</summary>
        Public WriteOnly Property CtlText As String
            Set(value As String)
                AddText(value, False)
            End Set
        End Property

        Public Property CurrentX As Double
            Get
                Return If(mbMidLine, mvCurX, LeftBound())
            End Get
            Set(value As Double)
                mvCurX = value
                mbMidLine = True
            End Set
        End Property

        Public Property CurrentY As Double
            Get
                Return mvCurY
            End Get
            Set(value As Double)
                mvCurY = value
            End Set
        End Property

        Public Property Columns As Short
            Get
                Return mvColumns
            End Get
            Set(value As Short)
                mvColumns = Math.Max(CShort(1), value)
                If mvCol > mvColumns Then mvCol = 1
            End Set
        End Property

        ''' <summary>Moves the cursor to the top of column value.</summary>
        Public Property CurrentColumn As Short
            Get
                Return mvCol
            End Get
            Set(value As Short)
                mvCol = Math.Min(Math.Max(CShort(1), value), mvColumns)
                mvCurY = MarginTop
                mbMidLine = False
            End Set
        End Property

        ''' <summary>A4 (no printer paper can be read here).</summary>
        Public ReadOnly Property PageWidth As Double
            Get
                Return If(Orientation = VSPrinter8Lib.OrientationSettings.orLandscape, 16838, 11906)
            End Get
        End Property

        ''' <summary>Draws the picture into the rectangle X1,Y1 - X2,Y2.</summary>
        Public Property Picture As Image
            Get
                Return mvPicture
            End Get
            Set(value As Image)
                mvPicture = value
                If value IsNot Nothing Then AddOp("P"c, X1, Y1, X2, Y2).Image = value
            End Set
        End Property

        Public Sub StartDoc()
            mvPages.Clear()
            NewPage()
            mvCurY = MarginTop
            mvScroll = 0
        End Sub

        Public Sub NewPage()
            mvPages.Add(New List(Of DocOp))
            mvCol = 1
            mvCurY = MarginTop
            mbMidLine = False
            mbInTable = False
        End Sub

        Public Sub EndDoc()
            mbInTable = False
            mbMidLine = False
            If Not Preview Then WriteDoc()
            Invalidate()
        End Sub

        ''' <summary>Drops the document being built; nothing is printed.</summary>
        Public Sub KillDoc()
            mvPages.Clear()
            mbInTable = False
            mbMidLine = False
            Invalidate()
        End Sub

        ''' <summary>Prints the kept document (with Preview False it went out at EndDoc).</summary>
        Public Sub PrintDoc(Optional ByVal Choose As Object = Nothing, Optional ByVal FromPage As Object = Nothing, Optional ByVal ToPage As Object = Nothing)
            If Preview Then WriteDoc()
        End Sub

        Public Sub DrawLine(ByVal X1 As Double, ByVal Y1 As Double, Optional ByVal X2 As Double = 0, Optional ByVal Y2 As Double = 0)
            AddOp("L"c, X1, Y1, X2, Y2).IsRule = True
        End Sub

        ''' <summary>
        ''' Format: column specs "[&lt;^&gt;][~]width" (twips) split by the column separator of
        ''' TableSep; Header and Body: cells split by the column separator, rows by the row
        ''' separator. Append continues the table just added (its header is not printed again,
        ''' except at the top of a new page). A Color as shade fills the header/body rows.
        ''' </summary>
        Public Sub AddTable(ByVal Format As String, ByVal Header As String, ByVal Body As String, Optional ByVal HeaderShade As Object = Nothing, Optional ByVal BodyShade As Object = Nothing, Optional ByVal Append As Object = Nothing)
            Dim lsSep As String = If(Len(TableSep) >= 2, TableSep, "|;")
            Dim lvSpecs() As String = (Format & "").TrimEnd(lsSep(1)).Split(lsSep(0))
            Dim liN As Integer = lvSpecs.Length
            Dim lvW(liN - 1) As Double, lvAlign(liN - 1) As Integer, lvNoWrap(liN - 1) As Boolean
            Dim ldTotal As Double = 0
            Dim lbAppend As Boolean = Append IsNot Nothing AndAlso CBool(Append) AndAlso mbInTable
            For i = 0 To liN - 1
                Dim lsNum As String = ""
                For Each c As Char In lvSpecs(i)
                    Select Case c
                        Case "<"c : lvAlign(i) = 0
                        Case "^"c : lvAlign(i) = 1
                        Case ">"c : lvAlign(i) = 2
                        Case "~"c : lvNoWrap(i) = True
                        Case "0"c To "9"c, "."c : lsNum &= c
                    End Select
                Next
                lvW(i) = If(lsNum = "", 1440, Val(lsNum))
                ldTotal += lvW(i)
            Next
            Dim lvHead As List(Of String()) = SplitRows(Header, lsSep)
            If Not lbAppend Then
                mbRowOnPage = False
                mbAfterHeader = False
                mvBottom = Nothing
                For Each lvRow In lvHead
                    AddRow(lvRow, lvW, lvAlign, lvNoWrap, ldTotal, HeaderShade, Nothing, True)
                Next
            End If
            For Each lvRow In SplitRows(Body, lsSep)
                AddRow(lvRow, lvW, lvAlign, lvNoWrap, ldTotal, BodyShade, lvHead, False)
            Next
            mbInTable = True
            mbMidLine = False
        End Sub

        Private Shared Function SplitRows(ByVal psText As String, ByVal psSep As String) As List(Of String())
            Dim lvRows As New List(Of String())
            If psText & "" = "" Then Return lvRows
            For Each lsRow In psText.TrimEnd(psSep(1)).Split(psSep(1))
                lvRows.Add(lsRow.Split(psSep(0)))
            Next
            Return lvRows
        End Function

        Private Sub AddRow(ByVal pvCells() As String, ByVal pvW() As Double, ByVal pvAlign() As Integer, ByVal pvNoWrap() As Boolean, ByVal pdTotal As Double, ByVal poShade As Object, ByVal pvHead As List(Of String()), ByVal pbHeader As Boolean)
            Dim liN As Integer = pvW.Length
            Dim lvLines(liN - 1) As List(Of String)
            Dim liMax As Integer = 1
            Dim ldLineH As Double = FontSize * 24
            For i = 0 To liN - 1
                lvLines(i) = New List(Of String)
                Dim lsText As String = If(i < pvCells.Length, pvCells(i), "")
                If pvW(i) <= 2 * CellPadX Then Continue For     ' too narrow to show anything
                If pvNoWrap(i) Then lvLines(i).Add(lsText) Else lvLines(i).AddRange(WrapText(lsText, pvW(i) - 2 * CellPadX))
                liMax = Math.Max(liMax, lvLines(i).Count)
            Next
            Dim ldRowH As Double = liMax * ldLineH + 2 * CellPadY
            If NeedRoom(ldRowH) Then
                mbRowOnPage = False
                If pvHead IsNot Nothing Then
                    For Each lvRow In pvHead
                        AddRow(lvRow, pvW, pvAlign, pvNoWrap, pdTotal, Nothing, Nothing, True)
                    Next
                End If
            End If
            Dim ldLeft As Double = LeftBound()
            Dim ldAvail As Double = ColWidth()
            Dim ldX As Double = ldLeft + Choose(HAlign() + 1, 0, (ldAvail - pdTotal) / 2, ldAvail - pdTotal)
            Dim ldY As Double = mvCurY
            Dim ldRight As Double = ldX + pdTotal
            Dim ldBottom As Double = ldY + ldRowH
            If TypeOf poShade Is Color Then AddOp("F"c, ldX, ldY, ldRight, ldBottom).Color = CType(poShade, Color)
            Dim ldCellX As Double = ldX
            For i = 0 To liN - 1
                For k = 0 To lvLines(i).Count - 1
                    Dim ldW As Double = TextWidth(lvLines(i)(k))
                    Dim ldTX As Double = ldCellX + CellPadX + Choose(pvAlign(i) + 1, 0, (pvW(i) - 2 * CellPadX - ldW) / 2, pvW(i) - 2 * CellPadX - ldW)
                    AddTextOp(lvLines(i)(k), ldTX, ldY + CellPadY + k * ldLineH, ldW, pvAlign(i))
                Next
                ldCellX += pvW(i)
            Next
            Dim lsB As String = If(TableBorder >= 0 AndAlso TableBorder < mvBorders.Length, mvBorders(TableBorder), "")
            If Not mbRowOnPage Then
                If lsB.Contains("T") Then AddOp("L"c, ldX, ldY, ldRight, ldY)
            ElseIf lsB.Contains("R") OrElse (mbAfterHeader AndAlso Not pbHeader AndAlso lsB.Contains("H")) Then
                AddOp("L"c, ldX, ldY, ldRight, ldY)
            End If
            If lsB.Contains("S") Then
                AddOp("L"c, ldX, ldY, ldX, ldBottom)
                AddOp("L"c, ldRight, ldY, ldRight, ldBottom)
            End If
            If lsB.Contains("C") Then
                ldCellX = ldX
                For i = 0 To liN - 2
                    ldCellX += pvW(i)
                    AddOp("L"c, ldCellX, ldY, ldCellX, ldBottom)
                Next
            End If
            If lsB.Contains("B") Then
                If mbRowOnPage AndAlso mvBottom IsNot Nothing Then CurPage().Remove(mvBottom)
                mvBottom = AddOp("L"c, ldX, ldBottom, ldRight, ldBottom)
            End If
            mbRowOnPage = True
            mbAfterHeader = pbHeader
            mvCurY = ldBottom
        End Sub

        Private Sub AddText(ByVal psText As String, ByVal pbParagraph As Boolean)
            ' The device font "control" sends printer commands (bell, cut), not text.
            If String.Equals(FontName, "control", StringComparison.OrdinalIgnoreCase) Then Exit Sub
            Dim lvParts() As String = (psText & "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(CChar(vbLf))
            If pbParagraph AndAlso Not mbMidLine Then mvCurY += SpaceBefore
            For i = 0 To lvParts.Length - 1
                PlaceLine(lvParts(i))
                If i < lvParts.Length - 1 OrElse pbParagraph Then NewLine()
            Next
            mbInTable = False
        End Sub

        ' Lays one line of text out from the cursor, wrapping at the right margin of the column.
        Private Sub PlaceLine(ByVal psLine As String)
            Do
                If Not mbMidLine Then NeedRoom(LineHeight())
                Dim ldLeft As Double = LeftBound()
                Dim ldRight As Double = ldLeft + ColWidth()
                Dim ldFrom As Double = If(mbMidLine, mvCurX, ldLeft)
                Dim lsPart As String = WrapText(psLine, ldRight - ldFrom)(0)
                Dim ldW As Double = TextWidth(lsPart)
                Dim liAlign As Integer = HAlign()
                Dim ldX As Double = Choose(liAlign + 1, ldFrom, ldLeft + (ldRight - ldLeft - ldW) / 2, ldRight - ldW)
                AddTextOp(lsPart, ldX, mvCurY, ldW, liAlign)
                mvCurX = ldX + ldW
                mbMidLine = True
                psLine = psLine.Substring(lsPart.Length).TrimStart(" "c)
                If psLine = "" Then Exit Do
                NewLine()
            Loop
        End Sub

        ' Splits psText into lines no wider than pdWidth (at least one character each), at a
        ' space where there is one.
        Private Function WrapText(ByVal psText As String, ByVal pdWidth As Double) As List(Of String)
            Dim lvLines As New List(Of String)
            Do
                If psText = "" OrElse TextWidth(psText) <= pdWidth Then
                    lvLines.Add(psText)
                    Return lvLines
                End If
                Dim liLo As Integer = 1, liHi As Integer = psText.Length - 1
                While liLo < liHi
                    Dim liMid As Integer = (liLo + liHi + 1) \ 2
                    If TextWidth(psText.Substring(0, liMid)) <= pdWidth Then liLo = liMid Else liHi = liMid - 1
                End While
                Dim liSpace As Integer = psText.LastIndexOf(" "c, liLo)
                If liSpace > 0 AndAlso psText.Substring(0, liSpace).Trim() <> "" Then liLo = liSpace
                lvLines.Add(psText.Substring(0, liLo))
                psText = psText.Substring(liLo).TrimStart(" "c)
                If psText = "" Then Return lvLines
            Loop
        End Function

        Private Sub NewLine()
            mvCurY += LineHeight()
            mbMidLine = False
        End Sub

        Private Function LineHeight() As Double
            Return FontSize * 24 * LineSpacing / 100
        End Function

        ' Moves to the next column or page when pdHeight does not fit; True when it moved.
        Private Function NeedRoom(ByVal pdHeight As Double) As Boolean
            If mvPages.Count = 0 Then NewPage()
            If mvCurY + pdHeight <= PageHeight() - MarginBottom OrElse mvCurY <= MarginTop Then Return False
            If mvCol < mvColumns Then
                mvCol += 1S
            Else
                mvPages.Add(New List(Of DocOp))
                mvCol = 1
            End If
            mvCurY = MarginTop
            mbMidLine = False
            Return True
        End Function

        Private Function PageHeight() As Double
            Return If(Orientation = VSPrinter8Lib.OrientationSettings.orLandscape, 11906, 16838)
        End Function

        Private Function ColWidth() As Double
            Return (PageWidth - MarginLeft - MarginRight - (mvColumns - 1) * ColumnSpacing) / mvColumns
        End Function

        Private Function LeftBound() As Double
            Return MarginLeft + (mvCol - 1) * (ColWidth() + ColumnSpacing)
        End Function

        ' 0 left, 1 center, 2 right (the vertical part of TextAlign is not used).
        Private Function HAlign() As Integer
            Dim liA As Integer = TextAlign
            If liA >= 12 Then Return (liA - 12) Mod 3
            If liA >= 9 Then Return 0
            Return liA Mod 3
        End Function

        Private Function CurPage() As List(Of DocOp)
            If mvPages.Count = 0 Then NewPage()
            Return mvPages(mvPages.Count - 1)
        End Function

        Private Function AddOp(ByVal pcKind As Char, ByVal pdX As Double, ByVal pdY As Double, ByVal pdX2 As Double, ByVal pdY2 As Double) As DocOp
            Dim lo As New DocOp With {.Kind = pcKind, .X = pdX, .Y = pdY, .X2 = pdX2, .Y2 = pdY2, .Color = PenColor}
            CurPage().Add(lo)
            Return lo
        End Function

        Private Sub AddTextOp(ByVal psText As String, ByVal pdX As Double, ByVal pdY As Double, ByVal pdW As Double, ByVal piAlign As Integer)
            If psText = "" Then Exit Sub
            Dim lo As DocOp = AddOp("T"c, pdX, pdY, pdX + pdW, pdY)
            lo.Text = psText
            lo.W = pdW
            lo.Align = piAlign
            lo.FontName = FontName
            lo.FontSize = FontSize
            lo.FontBold = FontBold
            ' "8 cpi (RED)" is the red-ink font of two-colour slip printers.
            lo.Color = If((FontName & "").ToUpper().Contains("RED"), Color.Red, TextColor)
        End Sub

        Private Function TextWidth(ByVal psText As String) As Double
            If psText = "" Then Return 0
            SyncLock mvMeasure
                Return mvMeasure.MeasureString(psText, GetFont(FontName, FontSize, FontBold), PointF.Empty, mvFormat).Width
            End SyncLock
        End Function

        Private Shared Function MakeFormat() As StringFormat
            Dim lo As StringFormat = CType(StringFormat.GenericTypographic.Clone(), StringFormat)
            lo.FormatFlags = lo.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap
            Return lo
        End Function

        ' Fonts are sized in twips (as pixels), so measuring gives twips and painting scales them.
        Private Shared Function GetFont(ByVal psName As String, ByVal psSize As Single, ByVal pbBold As Boolean) As Font
            Dim lsKey As String = psName & "|" & psSize & "|" & pbBold
            Dim lo As Font = Nothing
            SyncLock mvFonts
                If Not mvFonts.TryGetValue(lsKey, lo) Then
                    Dim liStyle As FontStyle = If(pbBold, FontStyle.Bold, FontStyle.Regular)
                    Dim lsPx As Single = If(psSize > 0, psSize, 10) * 20
                    Try
                        lo = New Font(psName & "", lsPx, liStyle, GraphicsUnit.Pixel)
                    Catch
                        lo = New Font(FontFamily.GenericSansSerif, lsPx, liStyle, GraphicsUnit.Pixel)
                    End Try
                    mvFonts(lsKey) = lo
                End If
            End SyncLock
            Return lo
        End Function

        ' The pages one under the other, scaled to the control's width; the mouse wheel scrolls.
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            g.Clear(BackColor)
            Dim lsScale As Single = CSng((Width - 20) / PageWidth)
            If lsScale <= 0 Then Exit Sub
            Dim lsPageH As Single = CSng(PageHeight())
            For i = 0 To mvPages.Count - 1
                Dim lsTop As Single = 10 + i * (lsPageH * lsScale + 10) - mvScroll
                If lsTop > Height OrElse lsTop + lsPageH * lsScale < 0 Then Continue For
                Dim loState = g.Save()
                g.TranslateTransform(10, lsTop)
                g.ScaleTransform(lsScale, lsScale)
                g.FillRectangle(Brushes.White, 0, 0, CSng(PageWidth), lsPageH)
                For Each lo In mvPages(i)
                    Select Case lo.Kind
                        Case "T"c
                            Using loBrush As New SolidBrush(lo.Color)
                                g.DrawString(lo.Text, GetFont(lo.FontName, lo.FontSize, lo.FontBold), loBrush, CSng(lo.X), CSng(lo.Y), mvFormat)
                            End Using
                        Case "L"c
                            Using loPen As New Pen(lo.Color, 0)
                                g.DrawLine(loPen, CSng(lo.X), CSng(lo.Y), CSng(lo.X2), CSng(lo.Y2))
                            End Using
                        Case "F"c
                            Using loBrush As New SolidBrush(lo.Color)
                                g.FillRectangle(loBrush, RectangleF.FromLTRB(CSng(lo.X), CSng(lo.Y), CSng(lo.X2), CSng(lo.Y2)))
                            End Using
                        Case "P"c
                            g.DrawImage(lo.Image, RectangleF.FromLTRB(CSng(lo.X), CSng(lo.Y), CSng(lo.X2), CSng(lo.Y2)))
                    End Select
                Next
                g.Restore(loState)
            Next
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            Focus()
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            Dim liMax As Integer = CInt(mvPages.Count * (PageHeight() * (Width - 20) / PageWidth + 10)) - Height + 10
            mvScroll = Math.Max(0, Math.Min(mvScroll - e.Delta, liMax))
            Invalidate()
            MyBase.OnMouseWheel(e)
        End Sub

        ' Writes the document as text into the print folder.
        Private Sub WriteDoc()
            Dim lsDir As String = Environment.GetEnvironmentVariable("AP7_PRINT_DIR")
            If String.IsNullOrEmpty(lsDir) Then lsDir = Path.Combine(Directory.GetCurrentDirectory(), "print")
            Directory.CreateDirectory(lsDir)
            Dim lsName As String = If(DocName = "", "document", DocName)
            For Each c As Char In Path.GetInvalidFileNameChars().Concat(":*?""<>|\/")
                lsName = lsName.Replace(c, "_"c)
            Next
            Dim lsBase As String = Path.Combine(lsDir, lsName & "_" & Now.ToString("yyyyMMdd_HHmmss_fff"))
            Dim lsFile As String = lsBase & ".txt"
            Dim liN As Integer = 1
            While File.Exists(lsFile)
                liN += 1
                lsFile = lsBase & "_" & liN & ".txt"
            End While
            File.WriteAllText(lsFile, DocText(), New UTF8Encoding(False))
        End Sub

        ' Each page as lines of text: items on one height form a line, placed at their position
        ' (TwipsPerChar twips a character, wide characters count two); drawn horizontal rules
        ' become dashes.
        Private Function DocText() As String
            Dim sb As New StringBuilder
            sb.AppendLine("DocName: " & DocName)
            sb.AppendLine("Device: " & Device)
            For p = 0 To mvPages.Count - 1
                sb.AppendLine("--- page " & (p + 1) & " ---")
                Dim lvItems = mvPages(p).Where(Function(o) o.Kind = "T"c OrElse o.Kind = "P"c OrElse (o.IsRule AndAlso Math.Abs(o.Y2 - o.Y) < 1)) _
                    .OrderBy(Function(o) Math.Round(o.Y)).ThenBy(Function(o) If(o.Kind = "L"c, 0, 1)).ThenBy(Function(o) o.X).ToList()
                If lvItems.Count = 0 Then Continue For
                Dim ldMinX As Double = lvItems.Min(Function(o) Math.Min(o.X, o.X2))
                Dim lsLine As New StringBuilder
                Dim lsKey As String = Nothing
                For Each lo In lvItems
                    Dim lsThisKey As String = Math.Round(lo.Y) & lo.Kind
                    If lsThisKey <> lsKey AndAlso lsKey IsNot Nothing Then
                        sb.AppendLine(lsLine.ToString().TrimEnd())
                        lsLine.Clear()
                    End If
                    lsKey = lsThisKey
                    Dim lsText As String
                    Dim ldAnchor As Double
                    Select Case lo.Kind
                        Case "T"c
                            lsText = lo.Text
                            ldAnchor = lo.X + lo.W * lo.Align / 2
                        Case "P"c
                            lsText = "[picture]"
                            ldAnchor = lo.X
                        Case Else
                            lsText = New String("-"c, Math.Max(1, CInt(Math.Abs(lo.X2 - lo.X) / TwipsPerChar)))
                            ldAnchor = Math.Min(lo.X, lo.X2)
                    End Select
                    Dim liWidth As Integer = CharWidth(lsText)
                    Dim liCol As Integer = CInt((ldAnchor - ldMinX) / TwipsPerChar - If(lo.Kind = "T"c, liWidth * lo.Align / 2, 0))
                    Dim liUsed As Integer = CharWidth(lsLine.ToString())
                    If liUsed < liCol Then
                        lsLine.Append(" "c, liCol - liUsed)
                    ElseIf liUsed > 0 AndAlso Not lsLine.ToString().EndsWith(" ") Then
                        lsLine.Append(" "c)
                    End If
                    lsLine.Append(lsText)
                Next
                sb.AppendLine(lsLine.ToString().TrimEnd())
            Next
            Return sb.ToString()
        End Function

        Private Shared Function CharWidth(ByVal psText As String) As Integer
            Return psText.Sum(Function(c) If(AscW(c) >= &H1100, 2, 1))
        End Function

    End Class

End Namespace
