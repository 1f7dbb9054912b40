' Stand-in for the GemBox.Spreadsheet library, which no registry here serves: only the types and
' members that apiExcel (Form1) calls, doing the work with ClosedXML (.xlsx) and PDFsharp (.pdf).
' Print is a stand-in for the printer. It does no licensing of its own.
Imports ClosedXML.Excel

''' <summary>
''' Cell colours have no transparency: only red, green and blue count.
''' </summary>
Friend Module Colors
    Friend Function Opaque(color As Drawing.Color) As XLColor
        Return XLColor.FromArgb(255, color.R, color.G, color.B)
    End Function
End Module

Public NotInheritable Class SpreadsheetInfo
    ''' <summary>
    ''' The key is ignored and nothing is checked in this stub, while GemBox Spreadsheet uses the
    ''' key to set its licence mode.
    ''' </summary>
    Public Shared Sub SetLicense(serialKey As String)
    End Sub
End Class

Public Class ExcelFile
    Private ReadOnly book As XLWorkbook

    Public ReadOnly Property Worksheets As ExcelWorksheetCollection

    Public Sub New()
        Me.New(New XLWorkbook())
    End Sub

    Private Sub New(book As XLWorkbook)
        Me.book = book
        Worksheets = New ExcelWorksheetCollection(book)
    End Sub

    Public Shared Function Load(fileName As String) As ExcelFile
        ' Only workbooks that ClosedXML can open load here, which means the .xlsx family; GemBox
        ' Spreadsheet also loads formats such as .xls and .csv, choosing the format from the
        ' extension.
        Return New ExcelFile(New XLWorkbook(fileName))
    End Function

    ''' <summary>
    ''' The format follows the extension: .pdf writes the cell text on pages, anything else the
    ''' workbook.
    ''' </summary>
    Public Sub Save(fileName As String)
        ' Every extension other than .pdf gets .xlsx content in this stub, even a name ending in
        ' .xls or .csv, while GemBox Spreadsheet picks the output format from the extension.
        If Path.GetExtension(fileName).ToLower = ".pdf" Then
            PdfText.Write(fileName, CellText())
        Else
            ' ClosedXML reads the stream of the last save again on the next one, so it stays open.
            Dim output As New MemoryStream()
            book.SaveAs(output)
            File.WriteAllBytes(fileName, output.ToArray())
        End If
    End Sub

    ''' <summary>
    ''' Printer stand-in: each copy becomes a PDF job in the printed-jobs folder of the printer.
    ''' </summary>
    Public Sub Print(printerName As String)
        Dim copies As Integer = Math.Max(1, Worksheets(0).PrintOptions.NumberOfCopies)
        For copy = 1 To copies
            PdfText.Write(PdfText.PrintJob(printerName), CellText())
        Next
    End Sub

    Private Function CellText() As IList(Of String())
        Dim rows As New List(Of String())
        For Each sheet In book.Worksheets
            Dim used = sheet.RangeUsed()
            If used Is Nothing Then Continue For
            Dim lastColumn As Integer = used.LastColumn().ColumnNumber()
            For r = 1 To used.LastRow().RowNumber()
                Dim row As IXLRow = sheet.Row(r)
                rows.Add(Enumerable.Range(1, lastColumn).Select(Function(c) row.Cell(c).GetFormattedString()).ToArray())
            Next
        Next
        Return rows
    End Function
End Class

Public Class ExcelWorksheetCollection
    Private ReadOnly book As XLWorkbook
    Private ReadOnly sheets As New Dictionary(Of IXLWorksheet, ExcelWorksheet)

    Friend Sub New(book As XLWorkbook)
        Me.book = book
    End Sub

    Default Public ReadOnly Property Item(index As Integer) As ExcelWorksheet
        Get
            Return Wrap(book.Worksheet(index + 1))
        End Get
    End Property

    Public Function Add(name As String) As ExcelWorksheet
        Return Wrap(book.Worksheets.Add(name))
    End Function

    Private Function Wrap(sheet As IXLWorksheet) As ExcelWorksheet
        If Not sheets.ContainsKey(sheet) Then sheets(sheet) = New ExcelWorksheet(sheet)
        Return sheets(sheet)
    End Function
End Class

Public Class ExcelWorksheet
    Private ReadOnly sheet As IXLWorksheet

    Public ReadOnly Property PrintOptions As ExcelPrintOptions
    Public ReadOnly Property HeadersFooters As SheetHeadersFooters
    Public ReadOnly Property Rows As ExcelRowCollection
    Public ReadOnly Property Columns As ExcelColumnCollection
    Public ReadOnly Property Pictures As ExcelPictureCollection

    Friend Sub New(sheet As IXLWorksheet)
        Me.sheet = sheet
        PrintOptions = New ExcelPrintOptions(sheet.PageSetup)
        HeadersFooters = New SheetHeadersFooters(sheet.PageSetup)
        Rows = New ExcelRowCollection(sheet)
        Columns = New ExcelColumnCollection(sheet)
        Pictures = New ExcelPictureCollection(sheet)
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return sheet.Name
        End Get
    End Property

    Public ReadOnly Property Cells As CellRange
        Get
            Return New CellRange(sheet.Range(1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber))
        End Get
    End Property

    Public Function CalculateMaxUsedColumns() As Integer
        Dim last = sheet.LastColumnUsed()
        Return If(last Is Nothing, 0, last.ColumnNumber())
    End Function

    ''' <summary>
    ''' Frozen panes keep the rows above and the columns left of the split in view.
    ''' </summary>
    Public WriteOnly Property Panes As WorksheetPanes
        Set(value As WorksheetPanes)
            If value.State = PanesState.Frozen Then sheet.SheetView.Freeze(value.RowSplit, value.ColumnSplit)
        End Set
    End Property
End Class

Public Enum PanesState
    None
    Frozen
End Enum

Public Enum PanePosition
    TopLeft
    TopRight
    BottomLeft
    BottomRight
End Enum

Public Class WorksheetPanes
    Friend ReadOnly State As PanesState
    Friend ReadOnly ColumnSplit As Integer
    Friend ReadOnly RowSplit As Integer

    ''' <summary>
    ''' The first visible cell and the active pane are left to the spreadsheet program.
    ''' </summary>
    Public Sub New(state As PanesState, columnSplit As Integer, rowSplit As Integer, topLeftCell As String, activePane As PanePosition)
        Me.State = state
        Me.ColumnSplit = columnSplit
        Me.RowSplit = rowSplit
    End Sub
End Class

''' <summary>
''' Cells by zero-based row and column from the range's first cell, or by A1 name on the sheet.
''' </summary>
Public Class CellRange
    Private ReadOnly range As IXLRangeBase

    Friend Sub New(range As IXLRangeBase)
        Me.range = range
    End Sub

    ''' <summary>
    ''' A row or column before the range gives a cell with no name.
    ''' </summary>
    Default Public ReadOnly Property Item(row As Integer, column As Integer) As ExcelCell
        Get
            Dim first = range.RangeAddress.FirstAddress
            If row < 0 OrElse column < 0 Then Return New ExcelCell(Nothing)
            Return New ExcelCell(range.Worksheet.Cell(first.RowNumber + row, first.ColumnNumber + column))
        End Get
    End Property

    Default Public ReadOnly Property Item(name As String) As ExcelCell
        Get
            Return New ExcelCell(range.Worksheet.Cell(name))
        End Get
    End Property

    Public Function GetSubrange(firstCell As String, lastCell As String) As CellRange
        Return New CellRange(range.Worksheet.Range(firstCell, lastCell))
    End Function

    Public ReadOnly Property Style As CellStyle
        Get
            Return New CellStyle(range.Style)
        End Get
    End Property
End Class

Public Class ExcelCell
    Private ReadOnly cell As IXLCell

    Friend Sub New(cell As IXLCell)
        Me.cell = cell
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return If(cell Is Nothing, "", cell.Address.ToStringRelative())
        End Get
    End Property

    Public ReadOnly Property Style As CellStyle
        Get
            Return New CellStyle(cell.Style)
        End Get
    End Property

    ''' <summary>
    ''' Numbers, text, dates and booleans keep their type; Nothing empties the cell.
    ''' </summary>
    Public WriteOnly Property Value As Object
        Set(value As Object)
            Select Case True
                Case value Is Nothing : cell.Value = Blank.Value
                Case TypeOf value Is String : cell.Value = CStr(value)
                Case TypeOf value Is Boolean : cell.Value = CBool(value)
                Case TypeOf value Is Date : cell.Value = CDate(value)
                Case TypeOf value Is TimeSpan : cell.Value = CType(value, TimeSpan)
                Case Else : cell.Value = Convert.ToDouble(value)
            End Select
        End Set
    End Property

    Public Sub SetValue(value As Object)
        Me.Value = value
    End Sub
End Class

Public Class ExcelRowCollection
    Private ReadOnly sheet As IXLWorksheet

    Friend Sub New(sheet As IXLWorksheet)
        Me.sheet = sheet
    End Sub

    Default Public ReadOnly Property Item(index As Integer) As ExcelRow
        Get
            Return New ExcelRow(sheet, index)
        End Get
    End Property

    ''' <summary>
    ''' A row by its name, the 1-based number shown on the sheet.
    ''' </summary>
    Default Public ReadOnly Property Item(name As String) As ExcelRow
        Get
            Return New ExcelRow(sheet, Integer.Parse(name) - 1)
        End Get
    End Property

    ''' <summary>
    ''' Rows up to the last one in use.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Dim last = sheet.LastRowUsed()
            Return If(last Is Nothing, 0, last.RowNumber())
        End Get
    End Property
End Class

Public Class ExcelRow
    Private ReadOnly sheet As IXLWorksheet

    Public ReadOnly Property Index As Integer

    Friend Sub New(sheet As IXLWorksheet, index As Integer)
        Me.sheet = sheet
        Me.Index = index
    End Sub

    Public ReadOnly Property Cells As CellRange
        Get
            Return New CellRange(sheet.Row(Index + 1).AsRange())
        End Get
    End Property
End Class

Public Class ExcelColumnCollection
    Private ReadOnly sheet As IXLWorksheet

    Friend Sub New(sheet As IXLWorksheet)
        Me.sheet = sheet
    End Sub

    Default Public ReadOnly Property Item(index As Integer) As ExcelColumn
        Get
            Return New ExcelColumn(sheet.Column(index + 1))
        End Get
    End Property

    ''' <summary>
    ''' A column by its letters, such as "C".
    ''' </summary>
    Default Public ReadOnly Property Item(name As String) As ExcelColumn
        Get
            Return New ExcelColumn(sheet.Column(name))
        End Get
    End Property
End Class

Public Enum LengthUnit
    ZeroCharacterWidth
    Pixel
    Inch
    Centimeter
    Millimeter
End Enum

Public Class ExcelColumn
    ' Width of one zero character of the default font, in pixels at 96 dpi.
    Private Const PixelsPerCharacter As Double = 7

    Private ReadOnly column As IXLColumn

    Friend Sub New(column As IXLColumn)
        Me.column = column
    End Sub

    ''' <summary>
    ''' Fits the width to the content of rows firstRow to lastRow, scaled by scaling.
    ''' </summary>
    Public Sub AutoFit(scaling As Double, firstRow As ExcelRow, lastRow As ExcelRow)
        column.AdjustToContents(firstRow.Index + 1, Math.Max(firstRow.Index, lastRow.Index) + 1)
        column.Width *= scaling
    End Sub

    Public Sub SetWidth(value As Double, unit As LengthUnit)
        Dim pixels As Double
        Select Case unit
            Case LengthUnit.Pixel : pixels = value
            Case LengthUnit.Inch : pixels = value * 96
            Case LengthUnit.Centimeter : pixels = value * 96 / 2.54
            Case LengthUnit.Millimeter : pixels = value * 96 / 25.4
            Case Else : pixels = value * PixelsPerCharacter
        End Select
        column.Width = pixels / PixelsPerCharacter
    End Sub

    Public ReadOnly Property Style As CellStyle
        Get
            Return New CellStyle(column.Style)
        End Get
    End Property

    Public ReadOnly Property Cells As CellRange
        Get
            Return New CellRange(column.AsRange())
        End Get
    End Property
End Class

Public Class ExcelPictureCollection
    Private ReadOnly sheet As IXLWorksheet

    Friend Sub New(sheet As IXLWorksheet)
        Me.sheet = sheet
    End Sub

    ''' <summary>
    ''' Places the picture file with its top left corner on the cell named by position.
    ''' </summary>
    Public Sub Add(fileName As String, position As String)
        sheet.AddPicture(fileName).MoveTo(sheet.Cell(position))
    End Sub
End Class

Public Enum UnderlineStyle
    None
    [Single]
End Enum

Public Enum MultipleBorders
    Outside
End Enum

Public Enum LineStyle
    None
    Thin
    Medium
    Dashed
    Dotted
    Thick
    [Double]
    Hair
    MediumDashed
End Enum

Public Enum HorizontalAlignmentStyle
    General
    Left
    Center
    Right
    Justify
    Distributed
End Enum

Public Class CellStyle
    Private ReadOnly style As IXLStyle

    Friend Sub New(style As IXLStyle)
        Me.style = style
    End Sub

    Public WriteOnly Property NumberFormat As String
        Set(value As String)
            style.NumberFormat.Format = value
        End Set
    End Property

    Public ReadOnly Property Font As ExcelFont
        Get
            Return New ExcelFont(style.Font)
        End Get
    End Property

    Public ReadOnly Property FillPattern As FillPattern
        Get
            Return New FillPattern(style.Fill)
        End Get
    End Property

    Public ReadOnly Property Borders As CellBorders
        Get
            Return New CellBorders(style.Border)
        End Get
    End Property

    Public WriteOnly Property HorizontalAlignment As HorizontalAlignmentStyle
        Set(value As HorizontalAlignmentStyle)
            style.Alignment.Horizontal = Alignments(value)
        End Set
    End Property

    Private Shared ReadOnly Alignments As XLAlignmentHorizontalValues() = {
        XLAlignmentHorizontalValues.General, XLAlignmentHorizontalValues.Left, XLAlignmentHorizontalValues.Center,
        XLAlignmentHorizontalValues.Right, XLAlignmentHorizontalValues.Justify, XLAlignmentHorizontalValues.Distributed}
End Class

''' <summary>
''' Size is in twentieths of a point; a Weight of BoldWeight or more is bold.
''' </summary>
Public Class ExcelFont
    Public Const NormalWeight As Integer = 400
    Public Const BoldWeight As Integer = 700

    Private ReadOnly font As IXLFont

    Friend Sub New(font As IXLFont)
        Me.font = font
    End Sub

    Public WriteOnly Property Name As String
        Set(value As String)
            font.FontName = value
        End Set
    End Property

    Public Property Size As Integer
        Get
            Return CInt(font.FontSize * 20)
        End Get
        Set(value As Integer)
            font.FontSize = value / 20
        End Set
    End Property

    Public WriteOnly Property Color As Drawing.Color
        Set(value As Drawing.Color)
            font.FontColor = Opaque(value)
        End Set
    End Property

    Public WriteOnly Property Weight As Integer
        Set(value As Integer)
            font.Bold = value >= BoldWeight
        End Set
    End Property

    Public WriteOnly Property Italic As Boolean
        Set(value As Boolean)
            font.Italic = value
        End Set
    End Property

    Public WriteOnly Property UnderlineStyle As UnderlineStyle
        Set(value As UnderlineStyle)
            font.Underline = If(value = GemBox.Spreadsheet.UnderlineStyle.None, XLFontUnderlineValues.None, XLFontUnderlineValues.Single)
        End Set
    End Property
End Class

Public Class FillPattern
    Private ReadOnly fill As IXLFill

    Friend Sub New(fill As IXLFill)
        Me.fill = fill
    End Sub

    Public Sub SetSolid(color As Drawing.Color)
        fill.PatternType = XLFillPatternValues.Solid
        fill.BackgroundColor = Opaque(color)
    End Sub
End Class

Public Class CellBorders
    Private ReadOnly border As IXLBorder

    Friend Sub New(border As IXLBorder)
        Me.border = border
    End Sub

    Public Sub SetBorders(borders As MultipleBorders, color As Drawing.Color, style As LineStyle)
        border.OutsideBorder = LineStyles(style)
        border.OutsideBorderColor = Opaque(color)
    End Sub

    Private Shared ReadOnly LineStyles As XLBorderStyleValues() = {
        XLBorderStyleValues.None, XLBorderStyleValues.Thin, XLBorderStyleValues.Medium, XLBorderStyleValues.Dashed,
        XLBorderStyleValues.Dotted, XLBorderStyleValues.Thick, XLBorderStyleValues.Double, XLBorderStyleValues.Hair,
        XLBorderStyleValues.MediumDashed}
End Class

Public Enum PaperType
    Letter
    Legal
    A4
End Enum

''' <summary>
''' Page settings, margins in inches. The sheet keeps no copy count, so it is held here.
''' </summary>
Public Class PrintOptions
    Protected ReadOnly setup As IXLPageSetup

    Friend Sub New(setup As IXLPageSetup)
        Me.setup = setup
    End Sub

    Public Property NumberOfCopies As Integer = 1

    Public WriteOnly Property Portrait As Boolean
        Set(value As Boolean)
            setup.PageOrientation = If(value, XLPageOrientation.Portrait, XLPageOrientation.Landscape)
        End Set
    End Property

    Public WriteOnly Property PaperType As PaperType
        Set(value As PaperType)
            setup.PaperSize = PaperSizes(value)
        End Set
    End Property

    Private Shared ReadOnly PaperSizes As XLPaperSize() = {XLPaperSize.LetterPaper, XLPaperSize.LegalPaper, XLPaperSize.A4Paper}

    Public WriteOnly Property LeftMargin As Double
        Set(value As Double)
            setup.Margins.Left = value
        End Set
    End Property

    Public WriteOnly Property TopMargin As Double
        Set(value As Double)
            setup.Margins.Top = value
        End Set
    End Property

    Public WriteOnly Property RightMargin As Double
        Set(value As Double)
            setup.Margins.Right = value
        End Set
    End Property

    Public WriteOnly Property BottomMargin As Double
        Set(value As Double)
            setup.Margins.Bottom = value
        End Set
    End Property
End Class

Public Class ExcelPrintOptions
    Inherits PrintOptions

    Friend Sub New(setup As IXLPageSetup)
        MyBase.New(setup)
    End Sub

    Public WriteOnly Property HorizontalCentered As Boolean
        Set(value As Boolean)
            setup.CenterHorizontally = value
        End Set
    End Property

    Public WriteOnly Property VerticalCentered As Boolean
        Set(value As Boolean)
            setup.CenterVertically = value
        End Set
    End Property

    Public WriteOnly Property PrintBlackWhite As Boolean
        Set(value As Boolean)
            setup.BlackAndWhite = value
        End Set
    End Property

    Public WriteOnly Property PrintGridlines As Boolean
        Set(value As Boolean)
            setup.ShowGridlines = value
        End Set
    End Property

    ''' <summary>
    ''' True prints the pages across, row of pages by row of pages.
    ''' </summary>
    Public WriteOnly Property PrintPagesInRows As Boolean
        Set(value As Boolean)
            setup.PageOrder = If(value, XLPageOrderValues.OverThenDown, XLPageOrderValues.DownThenOver)
        End Set
    End Property

    ''' <summary>
    ''' Fits the sheet to a number of pages rather than scaling it; one page each way until the
    ''' widths below say otherwise.
    ''' </summary>
    Public WriteOnly Property FitToPage As Boolean
        Set(value As Boolean)
            If Not value Then
                setup.Scale = 100
            ElseIf setup.PagesWide = 0 AndAlso setup.PagesTall = 0 Then
                setup.FitToPages(1, 1)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pages across; 0 means no limit.
    ''' </summary>
    Public WriteOnly Property FitWorksheetWidthToPages As Integer
        Set(value As Integer)
            setup.FitToPages(value, setup.PagesTall)
        End Set
    End Property

    ''' <summary>
    ''' Pages down; 0 means no limit.
    ''' </summary>
    Public WriteOnly Property FitWorksheetHeightToPages As Integer
        Set(value As Integer)
            setup.FitToPages(setup.PagesWide, value)
        End Set
    End Property
End Class

Public Class SheetHeadersFooters
    Public ReadOnly Property DefaultPage As HeaderFooterPage

    Friend Sub New(setup As IXLPageSetup)
        DefaultPage = New HeaderFooterPage(setup)
    End Sub
End Class

Public Class HeaderFooterPage
    Public ReadOnly Property Header As HeaderFooterSections
    Public ReadOnly Property Footer As HeaderFooterSections

    Friend Sub New(setup As IXLPageSetup)
        Header = New HeaderFooterSections(setup.Header)
        Footer = New HeaderFooterSections(setup.Footer)
    End Sub
End Class

Public Class HeaderFooterSections
    Public ReadOnly Property LeftSection As HeaderFooterSection
    Public ReadOnly Property CenterSection As HeaderFooterSection
    Public ReadOnly Property RightSection As HeaderFooterSection

    Friend Sub New(headerFooter As IXLHeaderFooter)
        LeftSection = New HeaderFooterSection(headerFooter.Left)
        CenterSection = New HeaderFooterSection(headerFooter.Center)
        RightSection = New HeaderFooterSection(headerFooter.Right)
    End Sub
End Class

Public Class HeaderFooterSection
    Private ReadOnly item As IXLHFItem

    Friend Sub New(item As IXLHFItem)
        Me.item = item
    End Sub

    Public Function Append(text As String) As HeaderFooterSection
        item.AddText(text)
        Return Me
    End Function
End Class
