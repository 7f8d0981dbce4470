Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

''' <summary>The rules that the borders and texts jobs rest on: merged areas, runs of borders and
''' the free edition's limits.</summary>
Module CellRuleTests
    ''' <summary>
    ''' Sets all four sides of cell (r, c) to thin. Neighbouring boxed cells then give the same edge
    ''' twice, as one cell's bottom and the next one's top, and the tests below expect each such
    ''' edge to appear as one line.
    ''' </summary>
    Sub Box(ByVal sh As ISheet, ByVal r As Integer, ByVal c As Integer)
        Styled(sh, r, c, Sub(st)
                             st.BorderTop = BorderStyle.Thin : st.BorderBottom = BorderStyle.Thin
                             st.BorderLeft = BorderStyle.Thin : st.BorderRight = BorderStyle.Thin
                         End Sub)
    End Sub

    ''' <summary>
    ''' Six boxed cells, rows 1–2 by columns 1–3, are merged. The inner borders inside the merged
    ''' area must not be drawn, and the text must sit at the area's centre, not at A-cell B2's own
    ''' centre.
    ''' </summary>
    Public Sub MergedAreaIsDrawnUncutWithItsTextCentred()
        Dim outputs As String = ConvertBook("結合.xlsx",
            Sub(wb)
                Dim sh As ISheet = Grid(wb, "表", 4, 5)
                For r As Integer = 1 To 2
                    For c As Integer = 1 To 3
                        Box(sh, r, c)
                    Next
                Next
                Dim cell As ICell = Styled(sh, 1, 1, Sub(st)
                                                         st.Alignment = HorizontalAlignment.Center
                                                         st.VerticalAlignment = VerticalAlignment.Center
                                                     End Sub)
                cell.SetCellValue("結合")
                ' Rows 1 to 2 and columns 1 to 3, counted from 0, so the area spans column edges 1
                ' to 4 and row edges 1 to 3.
                sh.AddMergedRegion(New CellRangeAddress(1, 2, 1, 3))
            End Sub)
        CheckLines(outputs,
            Line(X(1), Y(1), X(4), Y(1), 1, 2, 1), Line(X(1), Y(3), X(4), Y(3), 1, 2, 1),
            Line(X(1), Y(1), X(1), Y(3), 1, 2, 1), Line(X(4), Y(1), X(4), Y(3), 1, 2, 1))
        Dim t As String() = Sxf(outputs & ".sfc", "text_string_feature").Single()
        Check(t(3) = "結合" AndAlso t(11) = "5", "centred text")
        ' The centre is X = (57.4 + 79.6) / 2 = 68.5 and Y = (234.3 + 208.9) / 2 = 221.6.
        Check(Near({Num(t(4)), Num(t(5))}, {(X(1) + X(4)) / 2, (Y(1) + Y(3)) / 2}), "text at the merged area's centre")
    End Sub

    ''' <summary>
    ''' Column 4 has no top border, so it leaves a gap. The thin run over columns 1–2 joins into one
    ''' line and stops where the weight turns medium at column 3.
    ''' </summary>
    Public Sub BorderRunsJoinEqualWeightsAndSplitWhereTheyChange()
        Dim outputs As String = ConvertBook("連続.xlsx",
            Sub(wb)
                Dim sh As ISheet = Grid(wb, "表", 5, 7)
                Styled(sh, 1, 1, Sub(st) st.BorderTop = BorderStyle.Thin)
                Styled(sh, 1, 2, Sub(st) st.BorderTop = BorderStyle.Thin)
                Styled(sh, 1, 3, Sub(st) st.BorderTop = BorderStyle.Medium)
                Styled(sh, 1, 5, Sub(st) st.BorderTop = BorderStyle.Thin)
                For r As Integer = 2 To 4
                    Styled(sh, r, 6, Sub(st) st.BorderLeft = BorderStyle.Thin)
                Next
            End Sub)
        ' Width 2 is thin and width 4 is medium. The three left borders in rows 2–4 become one
        ' vertical line from Y(2) to Y(5).
        CheckLines(outputs,
            Line(X(1), Y(1), X(3), Y(1), 1, 2, 1), Line(X(3), Y(1), X(4), Y(1), 1, 4, 1),
            Line(X(5), Y(1), X(6), Y(1), 1, 2, 1), Line(X(6), Y(2), X(6), Y(5), 1, 2, 1))
    End Sub

    Public Sub FreeEditionKeepsTenColumnsTenRowsAndTenCharacters()
        Dim outputs As String = ConvertBook("制限.xlsx",
            Sub(wb)
                Dim sh As ISheet = Grid(wb, "表", 12, 12)
                For r As Integer = 0 To 11
                    For c As Integer = 0 To 11
                        Box(sh, r, c)
                    Next
                Next
                ' Column 10 and row 10 (the 11th, counted from 0) lie outside the kept area, so
                ' neither text is expected.
                sh.GetRow(0).GetCell(10).SetCellValue("列11")
                sh.GetRow(10).GetCell(0).SetCellValue("行11")
                sh.GetRow(0).GetCell(0).SetCellValue("一二三四五六七八九十十一")
            End Sub)
        Dim expected As New List(Of Double())
        ' Edges 0 to 10 give 11 lines each way, 22 in all, each spanning only the kept ten columns
        ' or ten rows.
        For i As Integer = 0 To 10
            expected.Add(Line(X(0), Y(i), X(10), Y(i), 1, 2, 1))
            expected.Add(Line(X(i), Y(0), X(i), Y(10), 1, 2, 1))
        Next
        CheckLines(outputs, expected.ToArray())
        Dim texts = Sxf(outputs & ".sfc", "text_string_feature").Select(Function(a) a(3)).ToList()
        Check(String.Concat(texts) = "一二三四五六七八九十", "only A1's text, cut at 10 characters: " & String.Join("|", texts))
    End Sub
End Module
