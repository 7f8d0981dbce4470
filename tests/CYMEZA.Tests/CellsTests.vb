Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Module CellsTests
    ''' <summary>Columns 20 points wide and rows 36 points high, so edges fall on whole millimetres
    ''' times 25.4 / 72; a cell is made at every (row, col) that SET names.</summary>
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

    Function Styled(ByVal sh As ISheet, ByVal r As Integer, ByVal c As Integer, ByVal setup As Action(Of ICellStyle)) As ICell
        Dim cell As ICell = If(sh.GetRow(r).GetCell(c), sh.GetRow(r).CreateCell(c))
        Dim st As ICellStyle = sh.Workbook.CreateCellStyle()
        setup(st)
        cell.CellStyle = st
        Return cell
    End Function

    Public Sub BordersBecomeLinesAtCellEdges()
        Dim dir As String = NewFolder()
        Books.Save(dir, "罫線.xlsx", Sub(wb)
                                       Dim sh As ISheet = Grid(wb, "表", 12, 12)
                                       For c As Integer = 1 To 3
                                           Styled(sh, 1, c, Sub(st) st.BorderTop = BorderStyle.Thin)
                                       Next
                                       sh.AddMergedRegion(New CellRangeAddress(1, 2, 1, 3))
                                       Styled(sh, 4, 1, Sub(st) st.BorderBottom = BorderStyle.Medium)
                                       Styled(sh, 11, 11, Sub(st) st.BorderTop = BorderStyle.Thin)
                                   End Sub)
        Dim f As CYMEZA.TextLayoutForm = StartForm()
        OpenBook(f, dir, "罫線.xlsx")
        Convert(f, DialogResult.No, "表")
        For Each l In Sxf(Path.Combine(dir, "罫線表.sfc"), "line_feature")
            Console.WriteLine(String.Join(" ", l))
        Next
        For Each l In Dxf(Path.Combine(dir, "罫線表.dxf"), "LINE")
            Console.WriteLine(String.Join(" ", l.Select(Function(kv) kv.Key & "=" & kv.Value)))
        Next
        Console.WriteLine(String.Join("|", Messages))
    End Sub
End Module
Module ProbeTests
    Public Sub ProbeTexts()
        Dim dir As String = NewFolder()
        Books.Save(dir, "文字.xlsx", Sub(wb)
                                       Dim sh As ISheet = CellsTests.Grid(wb, "表", 12, 12)
                                       Dim bold As IFont = wb.CreateFont() : bold.IsBold = True
                                       CellsTests.Styled(sh, 0, 0, Sub(st) st.Alignment = HorizontalAlignment.Left).SetCellValue("左")
                                       CellsTests.Styled(sh, 1, 0, Sub(st) st.Alignment = HorizontalAlignment.Center).SetCellValue("中")
                                       CellsTests.Styled(sh, 2, 0, Sub(st) st.Alignment = HorizontalAlignment.Right).SetCellValue("右")
                                       CellsTests.Styled(sh, 3, 0, Sub(st) st.VerticalAlignment = VerticalAlignment.Top).SetCellValue("上")
                                       CellsTests.Styled(sh, 4, 0, Sub(st) st.SetFont(bold)).SetCellValue("太")
                                       CellsTests.Styled(sh, 5, 0, Sub(st) st.Rotation = 255).SetCellValue("縦書き")
                                       CellsTests.Styled(sh, 6, 0, Sub(st) st.Rotation = 45).SetCellValue("斜め")
                                       CellsTests.Styled(sh, 7, 0, Sub(st) st.WrapText = True).SetCellValue("折り返しの長い文")
                                       sh.GetRow(8).CreateCell(0).SetCellValue("ABCDEFGHIJKLMNO")
                                   End Sub)
        Dim f As CYMEZA.TextLayoutForm = StartForm()
        OpenBook(f, dir, "文字.xlsx")
        Convert(f, DialogResult.No, "表")
        For Each l In Sxf(Path.Combine(dir, "文字表.sfc"), "text_string_feature")
            Console.WriteLine(String.Join(" ", l))
        Next
        For Each l In Dxf(Path.Combine(dir, "文字表.dxf"), "TEXT")
            Console.WriteLine(String.Join(" ", l.Select(Function(kv) kv.Key & "=" & kv.Value)))
        Next
    End Sub
End Module
