' Stand-in for ComponentOne's C1.WPF.Excel workbook API (C1XLBook and the sheet, cell, style and
' range types it hands out), built on ClosedXML. Only the members ResultsExporter calls. Rows and
' columns are zero-based; column widths are in twips.
Imports System.Windows.Media
Imports ClosedXML.Excel

Namespace C1.WPF.Excel

    ''' <summary>
    ''' Wraps a ClosedXML workbook and shifts every zero-based row and column index up by one to
    ''' reach ClosedXML's one-based cells, columns and ranges. Unlike ComponentOne's XLCell, whose
    ''' Value and Formula can also be read back, this cell only lets them be set.
    ''' </summary>
    Public Enum CompatibilityMode
        Excel2007
    End Enum

    Public Enum FileFormat
        OpenXml
    End Enum

    Public Enum XLLineStyleEnum
        None
        Thin
    End Enum

    Public Enum XLFontScript
        None
    End Enum

    Public Enum XLUnderlineStyle
        None
        [Single]
    End Enum

    ''' <summary>
    ''' A workbook held in memory. It starts with one empty sheet, and only Save writes a file.
    ''' </summary>
    Public Class C1XLBook
        Implements IDisposable

        Private ReadOnly _Workbook As New XLWorkbook

        Public Sub New()
            Sheets = New XLSheetCollection(_Workbook)
            Sheets.Add("Sheet1")
        End Sub

        Public Property CompatibilityMode As CompatibilityMode

        Public ReadOnly Property Sheets As XLSheetCollection

        ''' <summary>
        ''' Writes OpenXml whatever the file's extension. Formulas are evaluated first, so they are
        ''' written with their cached values.
        ''' </summary>
        Public Sub Save(ByVal fileName As String, ByVal format As FileFormat)
            Using File As New IO.FileStream(fileName, IO.FileMode.Create)
                _Workbook.SaveAs(File, New SaveOptions With {.EvaluateFormulasBeforeSaving = True})
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _Workbook.Dispose()
        End Sub
    End Class

    Public Class XLSheetCollection
        Private ReadOnly _Workbook As XLWorkbook
        Private ReadOnly _Sheets As New List(Of XLSheet)

        Friend Sub New(ByVal workbook As XLWorkbook)
            _Workbook = workbook
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As XLSheet
            Get
                Return _Sheets(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As XLSheet
            Get
                Return _Sheets.Find(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function Add(ByVal name As String) As XLSheet
            Dim Sheet As New XLSheet(_Workbook.Worksheets.Add(name))
            _Sheets.Add(Sheet)
            Return Sheet
        End Function
    End Class

    Public Class XLSheet
        Private ReadOnly _Worksheet As IXLWorksheet

        Friend Sub New(ByVal worksheet As IXLWorksheet)
            _Worksheet = worksheet
            MergedCells = New XLCellRangeCollection(worksheet)
            Columns = New XLColumnCollection(worksheet)
        End Sub

        Public Property Name As String
            Get
                Return _Worksheet.Name
            End Get
            Set(ByVal value As String)
                _Worksheet.Name = value
            End Set
        End Property

        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal col As Integer) As XLCell
            Get
                Return New XLCell(_Worksheet.Cell(row + 1, col + 1))
            End Get
        End Property

        Public ReadOnly Property MergedCells As XLCellRangeCollection

        Public ReadOnly Property Columns As XLColumnCollection
    End Class

    Public Class XLColumnCollection
        Private ReadOnly _Worksheet As IXLWorksheet

        Friend Sub New(ByVal worksheet As IXLWorksheet)
            _Worksheet = worksheet
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As XLColumn
            Get
                Return New XLColumn(_Worksheet.Column(index + 1))
            End Get
        End Property
    End Class

    Public Class XLColumn
        Private ReadOnly _Column As IXLColumn

        Friend Sub New(ByVal column As IXLColumn)
            _Column = column
        End Sub

        ''' <summary>
        ''' Width in twips: 15 twips to a pixel at 96 DPI, 7 pixels to a character of the default font.
        ''' </summary>
        Public WriteOnly Property Width As Integer
            Set(ByVal value As Integer)
                _Column.Width = value / 15 / 7
            End Set
        End Property
    End Class

    Public Class XLCell
        Private ReadOnly _Cell As IXLCell

        Friend Sub New(ByVal cell As IXLCell)
            _Cell = cell
        End Sub

        Public WriteOnly Property Value As Object
            Set(ByVal value As Object)
                _Cell.Value = XLCellValue.FromObject(value)
            End Set
        End Property

        ''' <summary>
        ''' A formula without the leading "=".
        ''' </summary>
        Public WriteOnly Property Formula As String
            Set(ByVal value As String)
                _Cell.FormulaA1 = value
            End Set
        End Property

        ''' <summary>
        ''' The style's settings are copied into the cell when it is assigned.
        ''' </summary>
        Public WriteOnly Property Style As XLStyle
            Set(ByVal value As XLStyle)
                Dim CellStyle As IXLStyle = _Cell.Style
                If value.Font IsNot Nothing Then
                    CellStyle.Font.FontName = value.Font.FontName
                    CellStyle.Font.FontSize = value.Font.FontSize
                    CellStyle.Font.Bold = value.Font.Bold
                    CellStyle.Font.Italic = value.Font.Italic
                    CellStyle.Font.Strikethrough = value.Font.Strikeout
                    CellStyle.Font.Underline = If(value.Font.Underline = XLUnderlineStyle.Single, XLFontUnderlineValues.Single, XLFontUnderlineValues.None)
                    If value.Font.Color.HasValue Then
                        CellStyle.Font.FontColor = ToXLColor(value.Font.Color.Value)
                    End If
                End If
                If value.BackColorSet Then
                    CellStyle.Fill.PatternType = XLFillPatternValues.Solid
                    CellStyle.Fill.BackgroundColor = ToXLColor(value.BackColor)
                End If
                CellStyle.Border.TopBorder = ToBorder(value.BorderTop)
                CellStyle.Border.BottomBorder = ToBorder(value.BorderBottom)
                CellStyle.Border.LeftBorder = ToBorder(value.BorderLeft)
                CellStyle.Border.RightBorder = ToBorder(value.BorderRight)
            End Set
        End Property

        Private Shared Function ToXLColor(ByVal Colour As Color) As XLColor
            Return XLColor.FromArgb(Colour.A, Colour.R, Colour.G, Colour.B)
        End Function

        Private Shared Function ToBorder(ByVal LineStyle As XLLineStyleEnum) As XLBorderStyleValues
            Return If(LineStyle = XLLineStyleEnum.Thin, XLBorderStyleValues.Thin, XLBorderStyleValues.None)
        End Function
    End Class

    ''' <summary>
    ''' A cell style that many cells may share.
    ''' </summary>
    Public Class XLStyle
        Private _BackColor As Color

        Public Sub New(ByVal book As C1XLBook)
        End Sub

        Public Property Font As XLFont

        Public Property BackColor As Color
            Get
                Return _BackColor
            End Get
            Set(ByVal value As Color)
                _BackColor = value
                BackColorSet = True
            End Set
        End Property

        Friend Property BackColorSet As Boolean

        Public Property BorderTop As XLLineStyleEnum
        Public Property BorderBottom As XLLineStyleEnum
        Public Property BorderLeft As XLLineStyleEnum
        Public Property BorderRight As XLLineStyleEnum
    End Class

    Public Class XLFont
        Public Sub New(ByVal fontName As String, ByVal fontSize As Single)
            Me.FontName = fontName
            Me.FontSize = fontSize
        End Sub

        Public Sub New(ByVal fontName As String, ByVal fontSize As Single, ByVal bold As Boolean, ByVal italic As Boolean)
            Me.New(fontName, fontSize)
            Me.Bold = bold
            Me.Italic = italic
        End Sub

        Public Sub New(ByVal fontName As String, ByVal fontSize As Single, ByVal bold As Boolean, ByVal italic As Boolean, ByVal strikeout As Boolean, ByVal script As XLFontScript, ByVal underline As XLUnderlineStyle, ByVal color As Color)
            Me.New(fontName, fontSize, bold, italic)
            Me.Strikeout = strikeout
            Me.Underline = underline
            Me.Color = color
        End Sub

        Public ReadOnly Property FontName As String
        Public ReadOnly Property FontSize As Single
        Public ReadOnly Property Bold As Boolean
        Public ReadOnly Property Italic As Boolean
        Public ReadOnly Property Strikeout As Boolean
        Public ReadOnly Property Underline As XLUnderlineStyle
        Public ReadOnly Property Color As Color?
    End Class

    ''' <summary>
    ''' Rows and columns are zero-based and inclusive.
    ''' </summary>
    Public Class XLCellRange
        Public Sub New(ByVal rowFrom As Integer, ByVal rowTo As Integer, ByVal colFrom As Integer, ByVal colTo As Integer)
            Me.RowFrom = rowFrom
            Me.RowTo = rowTo
            Me.ColumnFrom = colFrom
            Me.ColumnTo = colTo
        End Sub

        Public ReadOnly Property RowFrom As Integer
        Public ReadOnly Property RowTo As Integer
        Public ReadOnly Property ColumnFrom As Integer
        Public ReadOnly Property ColumnTo As Integer

        Friend Function Overlaps(ByVal Other As XLCellRange) As Boolean
            Return RowFrom <= Other.RowTo AndAlso Other.RowFrom <= RowTo AndAlso ColumnFrom <= Other.ColumnTo AndAlso Other.ColumnFrom <= ColumnTo
        End Function
    End Class

    ''' <summary>
    ''' The merged ranges of a sheet. A range that overlaps one already merged is refused: Add
    ''' returns Nothing and the sheet is left as it was.
    ''' </summary>
    Public Class XLCellRangeCollection
        Private ReadOnly _Worksheet As IXLWorksheet
        Private ReadOnly _Ranges As New List(Of XLCellRange)

        Friend Sub New(ByVal worksheet As IXLWorksheet)
            _Worksheet = worksheet
        End Sub

        Public Function Add(ByVal range As XLCellRange) As XLCellRange
            If _Ranges.Exists(Function(r) r.Overlaps(range)) Then
                Return Nothing
            End If
            _Ranges.Add(range)
            _Worksheet.Range(range.RowFrom + 1, range.ColumnFrom + 1, range.RowTo + 1, range.ColumnTo + 1).Merge()
            Return range
        End Function

        Public Function Add(ByVal rowIndex As Integer, ByVal colIndex As Integer, ByVal rowCount As Integer, ByVal colCount As Integer) As XLCellRange
            Return Add(New XLCellRange(rowIndex, rowIndex + rowCount - 1, colIndex, colIndex + colCount - 1))
        End Function
    End Class

End Namespace
