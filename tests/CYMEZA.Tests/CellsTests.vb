Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

''' <summary>A sheet's borders and cell texts. The sheets are grids of columns
''' 7.4 mm wide and rows 12.7 mm high, so with the program's origin (50, 50) on an A3 sheet
''' (297 mm high) column edge c lies at x = 50 + 7.4c and row edge r at y = 247 - 12.7r.</summary>
Module CellsTests
    ''' <summary>
    ''' The single answer that ConvertBook passes to Convert for the question asked at the end of a
    ''' conversion.
    ''' </summary>
    ReadOnly NoMore As DialogResult() = {DialogResult.No}

    ''' <summary>
    ''' Worked example: X(4) = 50 + 29.6 = 79.6.
    ''' </summary>
    Function X(ByVal c As Integer) As Double
        Return 50 + 7.4 * c
    End Function

    ''' <summary>
    ''' Worked example: Y(1) = 234.3 and Y(3) = 208.9, so edges go down the page as r grows.
    ''' </summary>
    Function Y(ByVal r As Integer) As Double
        Return 247 - 12.7 * r
    End Function

    ''' <summary>
    ''' 256 × 4 width units make four characters, which the tests take as 7.4 mm, and 36 pt is 12.7
    ''' mm. Every row is created here because Styled and the tests call GetRow(r) without checking
    ''' for Nothing.
    ''' </summary>
    Function Grid(ByVal wb As IWorkbook, ByVal name As String, ByVal rows As Integer, ByVal cols As Integer) As ISheet
        Dim sh As ISheet = wb.CreateSheet(name)
        For c As Integer = 0 To cols - 1
            sh.SetColumnWidth(c, 256 * 4)
        Next
        For r As Integer = 0 To rows - 1
            sh.CreateRow(r).HeightInPoints = 36
        Next
        Return sh
    End Function

    ''' <summary>Gives cell (r, c), counted from 0, a style of its own.</summary>
    Function Styled(ByVal sh As ISheet, ByVal r As Integer, ByVal c As Integer, ByVal setup As Action(Of ICellStyle)) As ICell
        ' An existing cell is reused, so calling Styled again on a cell keeps its value and starts
        ' from its current style.
        Dim cell As ICell = If(sh.GetRow(r).GetCell(c), sh.GetRow(r).CreateCell(c))
        ' A new style for each call keeps changes off the style other cells share. Cloning first
        ' means earlier settings on the cell survive.
        Dim st As ICellStyle = sh.Workbook.CreateCellStyle()
        st.CloneStyleFrom(cell.CellStyle)
        setup(st)
        cell.CellStyle = st
        Return cell
    End Function

    ''' <summary>Converts sheet 表 of the book that FILL makes, and answers No at the end.</summary>
    Function ConvertBook(ByVal file As String, ByVal fill As Action(Of IWorkbook), Optional ByVal narrow As Boolean = False) As String
        ' The book is written to a fresh folder before the form opens it, and CheckBox1 is set
        ' before OpenBook and Convert run.
        Dim dir As String = NewFolder()
        Books.Save(dir, file, fill)
        Dim f As CYMEZA.TextLayoutForm = StartForm()
        f.CheckBox1.Checked = narrow
        OpenBook(f, dir, file)
        Convert(f, NoMore, "表")
        ' The output base path is the folder, then the file name without its extension, then the
        ' sheet name. For example, 罫線.xlsx gives dir/罫線表, and callers add .sfc or .dxf.
        Return Path.Combine(dir, Path.GetFileNameWithoutExtension(file) & "表")
    End Function

    ''' <summary>The line features as {x1, y1, x2, y2, font, width, colour}.</summary>
    Function Lines(ByVal outputs As String) As List(Of Double())
        ' Fields are reordered so coordinates come first: a(4)–a(7) are the ends, a(2) font, a(3)
        ' width and a(1) colour. This matches Line's order, so Near can compare element by
        ' element.
        Return Sxf(outputs & ".sfc", "line_feature").Select(Function(a) New Double() {Num(a(4)), Num(a(5)), Num(a(6)), Num(a(7)), Num(a(2)), Num(a(3)), Num(a(1))}).ToList()
    End Function

    Function Line(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal font As Integer, ByVal width As Integer, ByVal colour As Integer) As Double()
        Return {x1, y1, x2, y2, font, width, colour}
    End Function

    ''' <summary>Positions within 0.2 mm: a column is 7.41 mm wide, not 7.4, and edges are rounded to 0.1 mm.</summary>
    Function Near(ByVal a As Double(), ByVal b As Double()) As Boolean
        ' Only a's length is compared, so b must be at least as long. Worked example: edge 10 at
        ' 7.41 mm is 124.1 against X(10) = 124.0, a difference of 0.1.
        Return Enumerable.Range(0, a.Length).All(Function(i) Math.Abs(a(i) - b(i)) < 0.2)
    End Function

    Sub CheckLines(ByVal outputs As String, ByVal ParamArray expected As Double()())
        Dim got As List(Of Double()) = Lines(outputs)
        Dim shown As String = String.Join(" | ", got.Select(Function(l) String.Join(",", l)))
        ' The count must match, and every expected line must find some line near it.
        Check(got.Count = expected.Length AndAlso expected.All(Function(e) got.Any(Function(g) Near(g, e))), "lines: " & shown)
        ' The DXF must hold as many LINE entities as the SFC has line features.
        Check(Dxf(outputs & ".dxf", "LINE").Count = expected.Length, "DXF LINE count")
    End Sub

    Public Sub BordersBecomeLinesAtCellEdges()
        Dim outputs As String = ConvertBook("罫線.xlsx",
            Sub(wb)
                Dim sh As ISheet = Grid(wb, "表", 12, 12)
                ' A bottom border of row 1 lies on row edge 2, hence Y(2) in the first expected
                ' line.
                Styled(sh, 1, 1, Sub(st) st.BorderBottom = BorderStyle.Thin)
                Styled(sh, 3, 1, Sub(st) st.BorderBottom = BorderStyle.Medium)
                Styled(sh, 5, 4, Sub(st) st.BorderTop = BorderStyle.Dashed)
                Styled(sh, 7, 6, Sub(st)
                                     st.BorderLeft = BorderStyle.Thin
                                     ' The cast works because a .xlsx name makes Books.Save build
                                     ' an XSSF workbook.
                                     CType(st, NPOI.XSSF.UserModel.XSSFCellStyle).SetLeftBorderColor(New NPOI.XSSF.UserModel.XSSFColor(New Byte() {255, 0, 0}))
                                 End Sub)
                Styled(sh, 2, 7, Sub(st)
                                     st.BorderDiagonalLineStyle = BorderStyle.Thin
                                     st.BorderDiagonal = BorderDiagonal.Backward
                                     CType(st, NPOI.XSSF.UserModel.XSSFCellStyle).SetDiagonalBorderColor(New NPOI.XSSF.UserModel.XSSFColor(New Byte() {255, 0, 0}))
                                 End Sub)
                ' Column 10 and row 11 fall outside the free edition's ten columns and rows, so
                ' these two borders give no lines. Only five lines are expected.
                Styled(sh, 1, 10, Sub(st) st.BorderTop = BorderStyle.Thin)
                Styled(sh, 11, 2, Sub(st) st.BorderTop = BorderStyle.Thin)
            End Sub)
        ' Dashed is font 2, red is colour 2, and the backward diagonal runs from the cell's top
        ' left (X7, Y2) to its bottom right (X8, Y3).
        CheckLines(outputs,
            Line(X(1), Y(2), X(2), Y(2), 1, 2, 1),
            Line(X(1), Y(4), X(2), Y(4), 1, 4, 1),
            Line(X(4), Y(5), X(5), Y(5), 2, 2, 1),
            Line(X(6), Y(7), X(6), Y(8), 1, 2, 2),
            Line(X(7), Y(2), X(8), Y(3), 1, 2, 2))
        ' In DXF, group 6 is the linetype, and only the dashed border is expected to carry one.
        ' Groups 10, 20 and 11 are start x, start y and end x.
        Dim dashed = Dxf(outputs & ".dxf", "LINE").Single(Function(e) e.ContainsKey(6))
        Check(dashed(6) = "HIDDEN" AndAlso Near({Num(dashed(10)), Num(dashed(20)), Num(dashed(11))}, {X(4), Y(5), X(5)}), "DXF dashed line")
        ' Group 62 is the DXF colour number, where 1 is red. The red left border and the red
        ' diagonal must both be there.
        Dim red = Dxf(outputs & ".dxf", "LINE").Where(Function(e) e(62) = "1").Select(Function(e) {Num(e(10)), Num(e(20)), Num(e(11)), Num(e(21))}).ToList()
        Check(red.Count = 2 AndAlso red.Any(Function(l) Near(l, {X(6), Y(7), X(6), Y(8)})) AndAlso red.Any(Function(l) Near(l, {X(7), Y(2), X(8), Y(3)})), "DXF red lines")
    End Sub

    Public Sub CellTextsBecomeTextFeatures()
        ' The .xls name makes Books.Save build an HSSF workbook.
        Dim outputs As String = ConvertBook("文字.xls",
            Sub(wb)
                Dim sh As ISheet = Grid(wb, "表", 10, 3)
                Dim bold As IFont = wb.CreateFont() : bold.IsBold = True
                Styled(sh, 0, 0, Sub(st) st.Alignment = HorizontalAlignment.Left).SetCellValue("左")
                Styled(sh, 1, 0, Sub(st) st.Alignment = HorizontalAlignment.Center).SetCellValue("中")
                Styled(sh, 2, 0, Sub(st) st.Alignment = HorizontalAlignment.Right).SetCellValue("右")
                Styled(sh, 3, 0, Sub(st) st.VerticalAlignment = VerticalAlignment.Top).SetCellValue("上")
                Styled(sh, 4, 0, Sub(st) st.SetFont(bold)).SetCellValue("太")
                Styled(sh, 5, 0, Sub(st) st.Rotation = 255).SetCellValue("縦書き")
                Styled(sh, 6, 0, Sub(st) st.Rotation = 45).SetCellValue("斜め")
                Styled(sh, 7, 0, Sub(st) st.WrapText = True).SetCellValue("折り返しの長い文")
                sh.GetRow(8).CreateCell(0).SetCellValue("ABCDEFGHIJKLMNO")
                Dim underlined As IFont = wb.CreateFont() : underlined.Underline = FontUnderlineType.Single
                Styled(sh, 8, 2, Sub(st)
                                     st.Rotation = 255 : st.ShrinkToFit = True : st.SetFont(underlined)
                                 End Sub).SetCellValue("縮めた下線付き")
                Dim struck As IFont = wb.CreateFont() : struck.IsStrikeout = True
                Styled(sh, 9, 2, Sub(st)
                                     st.Rotation = 255 : st.Alignment = HorizontalAlignment.Distributed : st.SetFont(struck)
                                 End Sub).SetCellValue("均等")
                sh.GetRow(9).CreateCell(0).SetCellValue(1.5)
                Styled(sh, 9, 1, Sub(st) st.DataFormat = 14).SetCellValue(New DateTime(2026, 12, 15))
            End Sub)
        ' text, x, y, anchor (1 bottom left, 2 bottom centre, 3 bottom right, 7 top left), angle, layer, direction
        Dim texts = Sxf(outputs & ".sfc", "text_string_feature").Select(Function(a) $"{a(3)} {Num(a(4)):0.0} {Num(a(5)):0.0} {a(11)} {Num(a(9)):0} {a(0)} {a(12)}").ToList()
        ' Example: 左 sits in row 0, whose bottom edge is Y(1). Its anchor is 1 mm right of X(0) =
        ' 50 and 0.5 mm above, giving 51.0 and 234.8.
        Dim expected As String() = {
            $"左 {X(0) + 1:0.0} {Y(1) + 0.5:0.0} 1 0 1 1",
            $"中 {(X(0) + X(1)) / 2:0.0} {Y(2) + 0.5:0.0} 2 0 1 1",
            $"右 {X(1) - 1:0.0} {Y(3) + 0.5:0.0} 3 0 1 1",
            $"上 {X(0) + 1:0.0} {Y(3) - 0.5:0.0} 7 0 1 1",
            $"太 {X(0) + 1:0.0} {Y(5) + 0.5:0.0} 1 0 3 1",
            $"縦書き {(X(0) + X(1)) / 2:0.0} {Y(6) + 0.5:0.0} 2 0 2 2",
            $"斜め {X(0) + 1:0.0} {Y(7) + 0.5:0.0} 1 45 1 1"}
        For Each e As String In expected
            Check(texts.Contains(e), "no text " & e & " in: " & String.Join(" | ", texts))
        Next
        ' This assumes texts come out row by row. The first seven entries are rows 0–6, and the
        ' wrapped pieces of row 7 follow until row 8's text.
        Dim wrapped As String() = texts.Skip(7).TakeWhile(Function(t) Not t.StartsWith("ABCDEFGHIJ")).Select(Function(t) t.Split(" "c)(0)).ToArray()
        Check(wrapped.Length > 1 AndAlso String.Concat(wrapped) = "折り返しの長い文", "wrapped over lines")
        Check(texts.Any(Function(t) t.StartsWith("ABCDEFGHIJ ")), "long text cut at 10 characters")
        ' A number in the default style is expected with anchor 3, bottom right.
        Check(texts.Any(Function(t) t.StartsWith("1.5 ") AndAlso t.Split(" "c)(3) = "3"), "a number is right aligned")
        Check(texts.Any(Function(t) t.StartsWith("2026/12/15 ")), "a date as Japanese Excel shows it: " & String.Join(" | ", texts))
        Dim drawn As List(Of Double()) = Lines(outputs)
        ' Only two lines are drawn. Both have x1 = x2 because the text is vertical, so the
        ' underline and the strike line run down the page.
        Check(drawn.Count = 2 AndAlso drawn.All(Function(l) Math.Abs(l(0) - l(2)) < 0.01), "the underline of shrunk vertical text and the strike line of distributed vertical text run along them: " & String.Join(" | ", drawn.Select(Function(l) String.Join(",", l))))
        Dim entities = Dxf(outputs & ".dxf", "TEXT")
        Check(entities.Count = texts.Count, "one TEXT entity a text")
        ' DXF group 1 is the text, 7 the style, 50 the rotation angle and 8 the layer.
        Check(entities.Single(Function(e) e(1) = "縦書き")(7) = "VTEXT", "vertical text style")
        Check(entities.Single(Function(e) e(1) = "斜め")(50) = "45", "rotated text angle")
        Check(entities.Single(Function(e) e(1) = "太")(8) = "LAYER3", "bold text layer")
    End Sub

    ''' <summary>Run under the Japanese locale, as on Japanese Windows, a full-width character is as wide as two
    ''' half-width ones.</summary>
    Public Sub JapaneseTextIsTwiceAsWideAsLatinText()
        Dim outputs As String = ConvertBook("全角.xlsx",
            Sub(wb)
                Dim sh As ISheet = Grid(wb, "表", 2, 1)
                ' A width of 20 characters keeps both texts from being cut.
                sh.SetColumnWidth(0, 256 * 20)
                sh.GetRow(0).CreateCell(0).SetCellValue("あいう")
                sh.GetRow(1).CreateCell(0).SetCellValue("abc")
            End Sub)
        ' The width is read from field 7 of each text feature, keyed by the text itself.
        Dim widths = Sxf(outputs & ".sfc", "text_string_feature").ToDictionary(Function(a) a(3), Function(a) Num(a(7)))
        Check(Math.Abs(widths("あいう") - 2 * widths("abc")) < 0.15, $"widths: あいう {widths("あいう")}, abc {widths("abc")}")
    End Sub
End Module
