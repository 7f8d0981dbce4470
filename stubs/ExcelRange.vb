' Part of the Excel stand-in (see Excel.vb): a range of cells with Excel's meanings, read through
' NPOI from .xlsx (XSSF) and .xls (HSSF) alike. Rows and columns count from 1; sizes are points.
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel
Imports NPOI.HSSF.UserModel
Imports NPOI.XSSF.UserModel.Extensions

Namespace Excel

    Public Class Range
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Row1, Col1, Row2, Col2 As Integer

        Friend Sub New(ByVal sheet As Worksheet, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
            Me.Sheet = sheet
            Row1 = r1 : Col1 = c1 : Row2 = r2 : Col2 = c2
        End Sub

        Private ReadOnly Property S As ISheet
            Get
                Return Sheet.Sheet
            End Get
        End Property

        ''' <summary>"$B$2" for one cell, "$B$2:$D$3" for more.</summary>
        Public ReadOnly Property Address As String
            Get
                Dim a As String = "$" & CellReference.ConvertNumToColString(Col1 - 1) & "$" & Row1
                If Row2 = Row1 AndAlso Col2 = Col1 Then Return a
                Return a & ":$" & CellReference.ConvertNumToColString(Col2 - 1) & "$" & Row2
            End Get
        End Property

        ''' <summary>Type 11 (xlCellTypeLastCell): the cell at the last used row and column.</summary>
        Public Function SpecialCells(ByVal Type As Integer) As Range
            ' Any Type other than 11 throws NotSupportedException in this stub, while Excel's
            ' SpecialCells also takes other XlCellType values, such as blanks, constants, formulas
            ' and visible cells.
            If Type <> 11 Then Throw New NotSupportedException("SpecialCells " & Type)
            Dim lastRow As Integer = 1, lastCol As Integer = 1
            For r As Integer = S.FirstRowNum To S.LastRowNum
                Dim row As IRow = S.GetRow(r)
                If row Is Nothing OrElse row.LastCellNum <= 0 Then Continue For
                lastRow = Math.Max(lastRow, r + 1)
                lastCol = Math.Max(lastCol, CInt(row.LastCellNum))
            Next
            For Each m As CellRangeAddress In S.MergedRegions
                lastRow = Math.Max(lastRow, m.LastRow + 1)
                lastCol = Math.Max(lastCol, m.LastColumn + 1)
            Next
            Return New Range(Sheet, lastRow, lastCol, lastRow, lastCol)
        End Function

        Public ReadOnly Property Width As Double
            Get
                Dim w As Double = 0
                For c As Integer = Col1 - 1 To Col2 - 1
                    w += Sheet.ColumnPoints(c)
                Next
                Return w
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Dim h As Double = 0
                For r As Integer = Row1 - 1 To Row2 - 1
                    h += Sheet.RowPoints(r)
                Next
                Return h
            End Get
        End Property

        Friend ReadOnly Property Cell As ICell
            Get
                Return S.GetRow(Row1 - 1)?.GetCell(Col1 - 1)
            End Get
        End Property

        ''' <summary>The format of the top-left cell: its own, else its row's, else its column's.</summary>
        Friend ReadOnly Property Style As ICellStyle
            Get
                Return StyleAt(Row1, Col1)
            End Get
        End Property

        Friend Function StyleAt(ByVal r As Integer, ByVal c As Integer) As ICellStyle
            If r < 1 OrElse c < 1 Then Return Nothing
            Dim row As IRow = S.GetRow(r - 1)
            Dim cell As ICell = row?.GetCell(c - 1)
            If cell IsNot Nothing Then Return cell.CellStyle
            If row IsNot Nothing AndAlso row.IsFormatted Then Return row.RowStyle
            Return S.GetColumnStyle(c - 1)
        End Function

        ''' <summary>The text as Japanese Excel shows it: the built-in dates 14 and 22 read "yyyy/m/d" there.</summary>
        Public ReadOnly Property Text As String
            Get
                ' Only the top-left cell is read here, and a number or date too wide for its
                ' column still comes back in full. Excel's Range.Text shows "#" signs for such a
                ' cell.
                If Cell Is Nothing Then Return ""
                Dim shown As New DataFormatter()
                shown.AddFormat(BuiltinFormats.GetBuiltinFormat(14), New SimpleDateFormat("yyyy'/'M'/'d"))
                shown.AddFormat(BuiltinFormats.GetBuiltinFormat(22), New SimpleDateFormat("yyyy'/'M'/'d H:mm"))
                Return shown.FormatCellValue(Cell, Sheet.Parent.Book.GetCreationHelper().CreateFormulaEvaluator())
            End Get
        End Property

        Public ReadOnly Property MergeCells As Boolean
            Get
                Return Merged() IsNot Nothing
            End Get
        End Property

        ''' <summary>The merged area that holds the top-left cell, or that cell alone.</summary>
        Public ReadOnly Property MergeArea As Range
            Get
                Dim m As CellRangeAddress = Merged()
                If m Is Nothing Then Return New Range(Sheet, Row1, Col1, Row1, Col1)
                Return New Range(Sheet, m.FirstRow + 1, m.FirstColumn + 1, m.LastRow + 1, m.LastColumn + 1)
            End Get
        End Property

        Private Function Merged() As CellRangeAddress
            For Each m As CellRangeAddress In S.MergedRegions
                If m.IsInRange(Row1 - 1, Col1 - 1) Then Return m
            Next
            Return Nothing
        End Function

        ''' <summary>XlBordersIndex: 5 diagonal down, 6 diagonal up, 7 left, 8 top, 9 bottom, 10 right.</summary>
        Public ReadOnly Property Borders(ByVal Index As Integer) As Border
            Get
                ' Indices 11 and 12 (inside vertical and inside horizontal) throw
                ' NotSupportedException in this stub, though Excel accepts them. Only the top-left
                ' cell's edges are read, not the outline of the whole range.
                Return New Border(Me, Index)
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Sheet.Parent.Book, Style)
            End Get
        End Property

        ''' <summary>XlHAlign: general 1, left -4131, center -4108, right -4152, fill 5, justify -4130, across 7, distributed -4117.</summary>
        Public ReadOnly Property HorizontalAlignment As Integer
            Get
                If Style Is Nothing Then Return 1
                Return {1, -4131, -4108, -4152, 5, -4130, 7, -4117}(CInt(Style.Alignment))
            End Get
        End Property

        ''' <summary>XlVAlign: top -4160, center -4108, bottom -4107, justify -4130, distributed -4117.</summary>
        Public ReadOnly Property VerticalAlignment As Integer
            Get
                If Style Is Nothing Then Return -4107
                Return {-4160, -4108, -4107, -4130, -4117}(CInt(Style.VerticalAlignment))
            End Get
        End Property

        ''' <summary>Degrees, or xlHorizontal -4128, xlUpward -4171, xlDownward -4170, xlVertical -4166.</summary>
        Public ReadOnly Property Orientation As Integer
            Get
                If Style Is Nothing Then Return -4128
                Dim r As Integer = Style.Rotation
                If r = 255 Then Return -4166
                If TypeOf Style Is XSSFCellStyle AndAlso r > 90 Then r = 90 - r
                Select Case r
                    Case 0 : Return -4128
                    Case 90 : Return -4171
                    Case -90 : Return -4170
                End Select
                Return r
            End Get
        End Property

        Public ReadOnly Property IndentLevel As Integer
            Get
                Return If(Style Is Nothing, 0, CInt(Style.Indention))
            End Get
        End Property

        Public ReadOnly Property WrapText As Boolean
            Get
                Return Style IsNot Nothing AndAlso Style.WrapText
            End Get
        End Property

        Public ReadOnly Property ShrinkToFit As Boolean
            Get
                Return Style IsNot Nothing AndAlso Style.ShrinkToFit
            End Get
        End Property
    End Class

    ''' <summary>One edge of a range's top-left cell. An edge that the cell leaves unset shows its
    ''' neighbour's facing edge, as Excel shows it.</summary>
    Public Class Border
        Private _style As BorderStyle = BorderStyle.None
        Private _color As Integer

        Friend Sub New(ByVal range As Range, ByVal index As Integer)
            Dim r As Integer = range.Row1, c As Integer = range.Col1
            Select Case index
                Case 5, 6
                    Dim st As ICellStyle = range.StyleAt(r, c)
                    If st Is Nothing Then Return
                    Dim wanted As BorderDiagonal = If(index = 5, BorderDiagonal.Backward, BorderDiagonal.Forward)
                    If (st.BorderDiagonal And wanted) = 0 Then Return
                    _style = st.BorderDiagonalLineStyle
                    _color = Colors.Of(range.Sheet.Parent.Book, st, BorderSide.DIAGONAL, st.BorderDiagonalColor)
                Case 7 : Take(range, r, c, BorderSide.LEFT, r, c - 1, BorderSide.RIGHT)
                Case 8 : Take(range, r, c, BorderSide.TOP, r - 1, c, BorderSide.BOTTOM)
                Case 9 : Take(range, r, c, BorderSide.BOTTOM, r + 1, c, BorderSide.TOP)
                Case 10 : Take(range, r, c, BorderSide.RIGHT, r, c + 1, BorderSide.LEFT)
                Case Else : Throw New NotSupportedException("Borders " & index)
            End Select
        End Sub

        Private Sub Take(ByVal range As Range, ByVal r As Integer, ByVal c As Integer, ByVal side As BorderSide, ByVal r2 As Integer, ByVal c2 As Integer, ByVal side2 As BorderSide)
            If Not Edge(range, r, c, side) Then Edge(range, r2, c2, side2)
        End Sub

        Private Function Edge(ByVal range As Range, ByVal r As Integer, ByVal c As Integer, ByVal side As BorderSide) As Boolean
            Dim st As ICellStyle = range.StyleAt(r, c)
            If st Is Nothing Then Return False
            Dim b As BorderStyle, idx As Short
            Select Case side
                Case BorderSide.LEFT : b = st.BorderLeft : idx = st.LeftBorderColor
                Case BorderSide.RIGHT : b = st.BorderRight : idx = st.RightBorderColor
                Case BorderSide.TOP : b = st.BorderTop : idx = st.TopBorderColor
                Case Else : b = st.BorderBottom : idx = st.BottomBorderColor
            End Select
            If b = BorderStyle.None Then Return False
            _style = b
            _color = Colors.Of(range.Sheet.Parent.Book, st, side, idx)
            Return True
        End Function

        ''' <summary>XlLineStyle: continuous 1, dash -4115, dot -4118, dash-dot 4, dash-dot-dot 5,
        ''' slant dash-dot 13, double -4119, none -4142.</summary>
        Public ReadOnly Property LineStyle As Integer
            Get
                Select Case _style
                    Case BorderStyle.None : Return -4142
                    Case BorderStyle.Dashed, BorderStyle.MediumDashed : Return -4115
                    Case BorderStyle.Dotted : Return -4118
                    Case BorderStyle.DashDot, BorderStyle.MediumDashDot : Return 4
                    Case BorderStyle.DashDotDot, BorderStyle.MediumDashDotDot : Return 5
                    Case BorderStyle.SlantedDashDot : Return 13
                    Case BorderStyle.Double : Return -4119
                End Select
                Return 1
            End Get
        End Property

        ''' <summary>XlBorderWeight: hairline 1, thin 2, medium -4138, thick 4.</summary>
        Public ReadOnly Property Weight As Integer
            Get
                Select Case _style
                    Case BorderStyle.Hair : Return 1
                    Case BorderStyle.Medium, BorderStyle.MediumDashed, BorderStyle.MediumDashDot, BorderStyle.MediumDashDotDot, BorderStyle.SlantedDashDot : Return -4138
                    Case BorderStyle.Thick, BorderStyle.Double : Return 4
                End Select
                Return 2
            End Get
        End Property

        ''' <summary>Red + 256 x green + 65536 x blue; automatic is 0 (black).</summary>
        Public ReadOnly Property Color As Integer
            Get
                Return _color
            End Get
        End Property
    End Class

    ''' <summary>A cell's font, or (made with no book) a shape text's font.</summary>
    Public Class Font
        Private ReadOnly _font As IFont
        Private ReadOnly _book As IWorkbook
        Friend Bold, Italic, Strike As Boolean
        Friend UnderlineStyle As Integer = -4142
        Friend RgbColor As Integer
        Private _name As String
        Private _size As Double

        Friend Sub New(ByVal book As IWorkbook, ByVal style As ICellStyle)
            _book = book
            If book Is Nothing Then Return
            _font = If(style Is Nothing, book.GetFontAt(0), style.GetFont(book))
            _name = _font.FontName : _size = _font.FontHeightInPoints
            Bold = _font.IsBold : Italic = _font.IsItalic : Strike = _font.IsStrikeout
            Select Case _font.Underline
                Case FontUnderlineType.Single : UnderlineStyle = 2
                Case FontUnderlineType.Double : UnderlineStyle = -4119
                Case FontUnderlineType.SingleAccounting : UnderlineStyle = 4
                Case FontUnderlineType.DoubleAccounting : UnderlineStyle = 5
            End Select
            If TypeOf _font Is XSSFFont Then RgbColor = Colors.Rgb(CType(_font, XSSFFont).GetXSSFColor()) Else RgbColor = Colors.Indexed(book, _font.Color)
        End Sub

        ''' <summary>
        ''' In this stub, setting Name or Size changes only this object, not any cell or shape text.
        ''' In Excel, setting a range's Font.Name or Font.Size restyles the cells.
        ''' </summary>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Public Property Size As Double
            Get
                Return _size
            End Get
            Set(ByVal value As Double)
                _size = value
            End Set
        End Property

        ''' <summary>As Japanese Excel names it: 標準, 太字, 斜体 or 太字 斜体.</summary>
        Public ReadOnly Property FontStyle As String
            Get
                If Bold AndAlso Italic Then Return "太字 斜体"
                If Bold Then Return "太字"
                If Italic Then Return "斜体"
                Return "標準"
            End Get
        End Property

        ''' <summary>Red + 256 x green + 65536 x blue.</summary>
        Public ReadOnly Property Color As Integer
            Get
                Return RgbColor
            End Get
        End Property

        Public ReadOnly Property Strikethrough As Boolean
            Get
                Return Strike
            End Get
        End Property

        ''' <summary>XlUnderlineStyle: none -4142, single 2, double -4119, single accounting 4, double accounting 5.</summary>
        Public ReadOnly Property Underline As Integer
            Get
                Return UnderlineStyle
            End Get
        End Property
    End Class

    ''' <summary>Colours as Excel gives them: red + 256 x green + 65536 x blue.</summary>
    Friend Module Colors
        Function Rgb(ByVal c As IColor) As Integer
            Dim b As Byte() = If(TypeOf c Is ExtendedColor, CType(c, ExtendedColor).RGB, If(TypeOf c Is NPOI.HSSF.Util.HSSFColor, CType(c, NPOI.HSSF.Util.HSSFColor).RGB, Nothing))
            If b Is Nothing Then Return 0
            Return b(0) + 256 * b(1) + 65536 * b(2)
        End Function

        ''' <summary>A palette index; 64 and 32767 are automatic.</summary>
        Function Indexed(ByVal book As IWorkbook, ByVal index As Short) As Integer
            If index = 64 OrElse index = 32767 OrElse TypeOf book IsNot HSSFWorkbook Then Return 0
            Return Rgb(CType(book, HSSFWorkbook).GetCustomPalette().GetColor(index))
        End Function

        Function [Of](ByVal book As IWorkbook, ByVal style As ICellStyle, ByVal side As BorderSide, ByVal index As Short) As Integer
            Dim x As XSSFCellStyle = TryCast(style, XSSFCellStyle)
            If x IsNot Nothing Then Return Rgb(If(side = BorderSide.DIAGONAL, x.DiagonalBorderXSSFColor, x.GetBorderColor(side)))
            Return Indexed(book, index)
        End Function
    End Module

End Namespace
