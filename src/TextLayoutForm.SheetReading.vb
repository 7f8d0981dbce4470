Partial Friend Class TextLayoutForm
    Inherits System.Windows.Forms.Form
    '
    '  ***　幅　SXF設定（列幅・行高・罫線・セル結合・セル文字）　***
    '
    Private Sub GOSUBWIDE()
        ' JobCount is reset here and then grows by one for each row in the two row loops below,
        ' and by one for each shape in GOSUBZUKEI.
        JobCount = 0 : JOBG = 0
        '使用範囲 A1から最終セルまで（無料版は FREEX 列 x FREEY 行まで）
        XMAX = 676 : YMAX = 32766
        CurrentLine = xlSheet.Cells.SpecialCells(XLLASTCELL).Address : ParseCellReferenceText()
        ' CX1 and CY1 hold the column and row of the sheet's last used cell, as parsed from its
        ' address.
        XMAX = CX1 : YMAX = CY1
        If RENKA = 0 Then
            If XMAX > FREEX Then XMAX = FREEX
            If YMAX > FREEY Then YMAX = FREEY
        End If
        ReDim PX(1, XMAX + 1)
        ReDim PY(1, YMAX + 1)
        ReDim CE(3, XMAX + 1, YMAX + 1)
        ReDim KETU(XMAX + 1, YMAX + 1)
        '列の右端（ポイント→mm、XL納り誤差 SEIDOK に丸める）
        CELX = 0
        For X = 1 To XMAX
            GOSUBROWS()
            CELW = xlSheet.Range(RANG).Width
            ' Points become millimetres. For example, 48 pt gives 16.93 mm.
            CELX = CELX + CELW * 25.4 / 72
            PX(1, X) = CELX
            ' Only the stored edge is rounded; CELX keeps the exact sum, so rounding errors do not
            ' build up. Example: CELX 16.93 with SEIDOK 0.5 gives Int(33.87 + 0.5) * 0.5 = 17.0.
            If SEIDOK > 0 Then PX(1, X) = Int(CELX / SEIDOK + 0.5) * SEIDOK
        Next
        ' The extra column gets the last real edge, so reads at XMAX + 1 stay inside the sheet.
        PX(1, XMAX + 1) = PX(1, XMAX)
        '行の下端
        CELY = 0
        For Y = 1 To YMAX
            GOSUBCOLU()
            CELH = xlSheet.Range(RANG).Height
            CELY = CELY + CELH * 25.4 / 72
            PY(1, Y) = CELY
            If SEIDOK > 0 Then PY(1, Y) = Int(CELY / SEIDOK + 0.5) * SEIDOK
        Next
        PY(1, YMAX + 1) = PY(1, YMAX)
        '罫線とセル結合　行 YMAX+1 は最終行の下辺、列 XMAX+1 は最終列の右辺
        For Y = 1 To YMAX + 1
            ' When CANCELMEMO is 1 after GOSUBPIC, the sub ends and CE and KETU stay only partly
            ' filled.
            JobCount = JobCount + 1 : GOSUBPIC()
            If CANCELMEMO = 1 Then Exit Sub
            For X = 1 To XMAX + 1
                GOSUBCELL()
                ' A real cell stores its top, left and two diagonal borders. A cell's bottom edge
                ' is the top edge of the next row, so only the extra row and column read bottom
                ' and right borders.
                If Y <= YMAX And X <= XMAX Then
                    STY1 = XLEDGETOP : GOSUBKEIGET() : CE(0, X, Y) = ZOKU - 32768
                    STY1 = XLEDGELEFT : GOSUBKEIGET() : CE(1, X, Y) = ZOKU - 32768
                    STY1 = XLDIAGONALUP : GOSUBKEIGET() : CE(2, X, Y) = ZOKU - 32768
                    STY1 = XLDIAGONALDOWN : GOSUBKEIGET() : CE(3, X, Y) = ZOKU - 32768
                    ' Every cell of a merged area stores the area's address, so the text loop can
                    ' find its top-left cell.
                    If xlSheet.Range(RANG).MergeCells Then KETU(X, Y) = xlSheet.Range(RANG).MergeArea.Address
                Else
                    ' In a single-line If, every statement after Then is conditional, so this read
                    ' runs only on the extra row.
                    If Y > YMAX Then STY1 = XLEDGEBOTTOM : GOSUBKEIGET() : CE(0, X, Y) = ZOKU - 32768
                    If X > XMAX Then STY1 = XLEDGERIGHT : GOSUBKEIGET() : CE(1, X, Y) = ZOKU - 32768
                End If
            Next
        Next
        'セルの文字（結合セルは左上のセルから）
        For Y = 1 To YMAX
            JobCount = JobCount + 1 : GOSUBPIC()
            If CANCELMEMO = 1 Then Exit Sub
            For X = 1 To XMAX
                CX2 = X : CY2 = Y
                If KETU(X, Y) > "" Then
                    CurrentLine = KETU(X, Y) : ParseRangeAddress()
                    ' Only the top-left cell of a merge draws text. CX2 and CY2 then hold the far
                    ' corner, so the box spans the whole area.
                    If CX1 <> X Or CY1 <> Y Then GoTo NEXT_CELL
                End If
                ' The box runs from the previous column and row edges to this cell's edges. For
                ' example, unmerged cell 3 spans PX(1, 2) to PX(1, 3).
                XBA = PX(1, X - 1) : YBA = PY(1, Y - 1)
                XEA = PX(1, CX2) : YEA = PY(1, CY2)
                GOSUBCELL()
                TEXA = xlSheet.Range(RANG).Text
                If TEXA = "" Then GoTo NEXT_CELL
                If RENKA = 0 Then TEXA = Microsoft.VisualBasic.Left(TEXA, FREEN)
                CurrentFont = xlSheet.Range(RANG).Font.Name
                RotationAngle = xlSheet.Range(RANG).Orientation
                ' GOSUBFONTGET records the pair of CurrentFont and TATE, up to 20 pairs, so it
                ' runs after the calls that may change them.
                GOSUBTATEKAI() : GOSUBFONTNO() : GOSUBFONTGET()
                MAINFONT = CurrentFont
                FONTSIZ = xlSheet.Range(RANG).Font.Size
                ' GOSUBMTEXP resets TextHeight from MAINTH, so the size must be kept there.
                GOSUBTSIZE() : MAINTH = TextHeight
                FONTSTY = xlSheet.Range(RANG).Font.FontStyle
                GOSUBFONTSTY() : MAINFUTO = TEXFUTO : MAINITA = TEXITA
                _colorValue = xlSheet.Range(RANG).Font.Color
                MapColorToIndex() : MAINCOL = ColourCount
                FONTPOZX = xlSheet.Range(RANG).HorizontalAlignment
                FONTPOZY = xlSheet.Range(RANG).VerticalAlignment
                GOSUBFONTPOZX() : GOSUBFONTPOZY()
                TEXIND = xlSheet.Range(RANG).IndentLevel
                ' CInt(True) is -1, so Abs gives 1 for on and 0 for off.
                TXTKAI = Math.Abs(CInt(xlSheet.Range(RANG).WrapText))
                TXTFIT = Math.Abs(CInt(xlSheet.Range(RANG).ShrinkToFit))
                StrikeFlag = Math.Abs(CInt(xlSheet.Range(RANG).Font.Strikethrough))
                ' Any underline style other than none counts as 1.
                If xlSheet.Range(RANG).Font.Underline = XLNONE Then TXTUND = 0 Else TXTUND = 1
                FURINN = 0 : FURITH = 0
                ' FigureFlag 0 sends GOSUBMTEXP to the cell-text branch, which uses XOffset and
                ' YOffset instead of shape margins.
                FigureFlag = 0
                ' GOSUBMTEXP reads TEXA, XBA to YEA and the MAIN values set above, and splits the
                ' text into lines.
                GOSUBMTEXP()
NEXT_CELL:
            Next
        Next
    End Sub
    '
    '  ***　RANG のセルの罫線 Borders(STY1) を ZOKU に詰める　***
    '
    Private Sub GOSUBKEIGET()
        ' GOSUBCELINE turns these three border values into ZOKU.
        StyleType = xlSheet.Range(RANG).Borders(STY1).LineStyle
        Weight = xlSheet.Range(RANG).Borders(STY1).Weight
        _colorValue = xlSheet.Range(RANG).Borders(STY1).Color
        GOSUBCELINE()
    End Sub

    '
    '  ***　図形　各図形を OBJBUN に渡し、図形の文字を GOSUBMTEXP に渡す　***
    '
    Private Sub GOSUBZUKEI()
        FigureCount = 0
        ' The shape count is read once before the loop.
        OBJALLNN = xlSheet.Shapes.Count
        For OJJ = 1 To OBJALLNN
            JobCount = JobCount + 1 : GOSUBPIC()
            If CANCELMEMO = 1 Then Exit Sub
            _shape = xlSheet.Shapes.Item(OJJ)
            OBJ = _shape.Name
            '位置と大きさ（ポイント→mm）
            OLS = _shape.Left : OTS = _shape.Top : OWS = _shape.Width : OHS = _shape.Height
            _shapeLeft = OLS * 25.4 / 72 : _shapeTop = OTS * 25.4 / 72
            _shapeWidth = OWS * 25.4 / 72 : _shapeHeight = OHS * 25.4 / 72
            _rotation = _shape.Rotation
            FlipHorizontal = 0 : FlipVertical = 0
            If _shape.HorizontalFlip Then ToggleFlipHorizontal()
            If _shape.VerticalFlip Then GOSUBFURAGUV()
            '線
            If _shape.Line.Visible Then
                StyleType = _shape.Line.DashStyle
                Weight = _shape.Line.Weight * 4
                _colorValue = _shape.Line.ForeColor.RGB
                ApplyShapeLineFlags()
                LineVisible = 1
            Else
                ' Without a visible line, the weight index and the visibility flag are both 0.
                LineWeightIndex = 0
                LineVisible = 0
            End If
            '塗り
            If _shape.Fill.Visible Then
                _colorValue = _shape.Fill.ForeColor.RGB
                MapColorToIndex()
                NURILC = ColourCount
            Else
                ' A fill colour index of 0 means no fill.
                NURILC = 0
            End If
            ' OBJBUN runs after all the position, flip, line and fill fields above are set.
            OBJBUN()
            '図形の文字
            TEXA = ""
            ' Any error while reading the text leaves TEXA empty, so such shapes skip the text
            ' block.
            On Error Resume Next
            TEXA = _shape.TextFrame.Characters.Text
            On Error GoTo 0
            If ZUTEXTSW = 1 And TEXA > "" Then
                If RENKA = 0 Then TEXA = Microsoft.VisualBasic.Left(TEXA, FREEN)
                ' The text box is the shape's unrotated bounds. GOSUBMTEXP rotates the lines about
                ' the box centre.
                XBA = _shapeLeft : YBA = _shapeTop
                XEA = _shapeLeft + _shapeWidth : YEA = _shapeTop + _shapeHeight
                ' These margins in millimetres are taken off the wrapping width and used to inset
                ' the start point.
                ZUTEXTL = _shape.TextFrame.MarginLeft * 25.4 / 72
                ZUTEXTR = _shape.TextFrame.MarginRight * 25.4 / 72
                ZUTEXTT = _shape.TextFrame.MarginTop * 25.4 / 72
                ZUTEXTB = _shape.TextFrame.MarginBottom * 25.4 / 72
                CurrentFont = _shape.TextFrame.Characters.Font.Name
                RotationAngle = _shape.TextFrame.Orientation
                GOSUBTATEKAI() : GOSUBFONTNO() : GOSUBFONTGET()
                MAINFONT = CurrentFont
                FONTSIZ = _shape.TextFrame.Characters.Font.Size
                GOSUBTSIZE() : MAINTH = TextHeight
                FONTSTY = _shape.TextFrame.Characters.Font.FontStyle
                GOSUBFONTSTY() : MAINFUTO = TEXFUTO : MAINITA = TEXITA
                _colorValue = _shape.TextFrame.Characters.Font.Color
                MapColorToIndex() : MAINCOL = ColourCount
                FONTPOZX = _shape.TextFrame.HorizontalAlignment
                FONTPOZY = _shape.TextFrame.VerticalAlignment
                GOSUBFONTPOZX() : GOSUBFONTPOZY()
                ' Shape text always wraps, with no indent and no shrink-to-fit.
                TEXIND = 0 : TXTKAI = 1 : TXTFIT = 0
                StrikeFlag = Math.Abs(CInt(_shape.TextFrame.Characters.Font.Strikethrough))
                If _shape.TextFrame.Characters.Font.Underline = XLNONE Then TXTUND = 0 Else TXTUND = 1
                FURINN = 0 : FURITH = 0
                FigureFlag = 1
                GOSUBMTEXP()
                ' This reset keeps later cell text from taking the figure branch.
                FigureFlag = 0
            End If
        Next
    End Sub

End Class
