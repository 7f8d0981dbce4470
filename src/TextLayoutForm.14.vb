Partial Friend Class TextLayoutForm
    Inherits System.Windows.Forms.Form
    '
    '  ***　幅　SXF設定（列幅・行高・罫線・セル結合・セル文字）　***
    '
    Private Sub GOSUBWIDE()
        JobCount = 0 : JOBG = 0
        '使用範囲 A1から最終セルまで（無料版は FREEX 列 x FREEY 行まで）
        XMAX = 676 : YMAX = 32766
        RANG1 = xlSheet.Cells.SpecialCells(XLLASTCELL).Address
        CurrentLine = RANG1 : ParseCellReferenceText()
        XK = CX1 : YK = CY1
        XMAX = XK : YMAX = YK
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
        For _dxfVertexIndex = 1 To XMAX
            GOSUBROWS()
            CELW = xlSheet.Range(RANG).Width
            CELX = CELX + CELW * 25.4 / 72
            PX(1, _dxfVertexIndex) = CELX
            If SEIDOK > 0 Then PX(1, _dxfVertexIndex) = Int(CELX / SEIDOK + 0.5) * SEIDOK
        Next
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
            JobCount = JobCount + 1 : GOSUBPIC()
            If CANCELMEMO = 1 Then Exit Sub
            For _dxfVertexIndex = 1 To XMAX + 1
                GOSUBCELL()
                If Y <= YMAX And _dxfVertexIndex <= XMAX Then
                    STY1 = XLEDGETOP : GOSUBKEIGET() : CE(0, _dxfVertexIndex, Y) = ZOKU - 32768
                    STY1 = XLEDGELEFT : GOSUBKEIGET() : CE(1, _dxfVertexIndex, Y) = ZOKU - 32768
                    STY1 = XLDIAGONALUP : GOSUBKEIGET() : CE(2, _dxfVertexIndex, Y) = ZOKU - 32768
                    STY1 = XLDIAGONALDOWN : GOSUBKEIGET() : CE(3, _dxfVertexIndex, Y) = ZOKU - 32768
                    If xlSheet.Range(RANG).MergeCells Then KETU(_dxfVertexIndex, Y) = xlSheet.Range(RANG).MergeArea.Address
                Else
                    If Y > YMAX Then STY1 = XLEDGEBOTTOM : GOSUBKEIGET() : CE(0, _dxfVertexIndex, Y) = ZOKU - 32768
                    If _dxfVertexIndex > XMAX Then STY1 = XLEDGERIGHT : GOSUBKEIGET() : CE(1, _dxfVertexIndex, Y) = ZOKU - 32768
                End If
            Next
        Next
        'セルの文字（結合セルは左上のセルから）
        For Y = 1 To YMAX
            JobCount = JobCount + 1 : GOSUBPIC()
            If CANCELMEMO = 1 Then Exit Sub
            For _dxfVertexIndex = 1 To XMAX
                CX2 = _dxfVertexIndex : CY2 = Y
                If KETU(_dxfVertexIndex, Y) > "" Then
                    CurrentLine = KETU(_dxfVertexIndex, Y) : ParseRangeAddress()
                    If CX1 <> _dxfVertexIndex Or CY1 <> Y Then GoTo NEXT_CELL
                End If
                XBA = PX(1, _dxfVertexIndex - 1) : YBA = PY(1, Y - 1)
                XEA = PX(1, CX2) : YEA = PY(1, CY2)
                GOSUBCELL()
                TEXA = xlSheet.Range(RANG).Text
                If TEXA = "" Then GoTo NEXT_CELL
                If RENKA = 0 Then TEXA = Microsoft.VisualBasic.Left(TEXA, FREEN)
                CurrentFont = xlSheet.Range(RANG).Font.Name
                RotationAngle = xlSheet.Range(RANG).Orientation
                GOSUBTATEKAI() : GOSUBFONTNO() : GOSUBFONTGET()
                MAINFONT = CurrentFont
                FONTSIZ = xlSheet.Range(RANG).Font.Size
                GOSUBTSIZE() : MAINTH = TextHeight
                FONTSTY = xlSheet.Range(RANG).Font.FontStyle
                GOSUBFONTSTY() : MAINFUTO = TEXFUTO : MAINITA = TEXITA
                _colorValue = xlSheet.Range(RANG).Font.Color
                MapColorToIndex() : MAINCOL = ColourCount
                FONTPOZX = xlSheet.Range(RANG).HorizontalAlignment
                FONTPOZY = xlSheet.Range(RANG).VerticalAlignment
                GOSUBFONTPOZX() : GOSUBFONTPOZY()
                TEXIND = xlSheet.Range(RANG).IndentLevel
                TXTKAI = Math.Abs(CInt(xlSheet.Range(RANG).WrapText))
                TXTFIT = Math.Abs(CInt(xlSheet.Range(RANG).ShrinkToFit))
                StrikeFlag = Math.Abs(CInt(xlSheet.Range(RANG).Font.Strikethrough))
                If xlSheet.Range(RANG).Font.Underline = XLNONE Then TXTUND = 0 Else TXTUND = 1
                FURINN = 0 : FURITH = 0
                FigureFlag = 0
                GOSUBMTEXP()
NEXT_CELL:
            Next
        Next
    End Sub
    '
    '  ***　RANG のセルの罫線 Borders(STY1) を ZOKU に詰める　***
    '
    Private Sub GOSUBKEIGET()
        StyleType = xlSheet.Range(RANG).Borders(STY1).LineStyle
        Weight = xlSheet.Range(RANG).Borders(STY1).Weight
        _colorValue = xlSheet.Range(RANG).Borders(STY1).Color
        GOSUBCELINE()
    End Sub

    Private Sub GOSUBZUKEI()
    End Sub

End Class
