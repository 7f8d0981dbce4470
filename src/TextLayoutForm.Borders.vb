' Draws cell border lines and converts cell addresses, fonts and text alignment for a grid whose
' column and row edge positions are held in PX and PY. GOSUBKEISENOUT walks the horizontal edges,
' then the vertical edges, then the corner-to-corner lines of each cell. It reads each edge's
' packed attribute from CE, joins neighbouring segments of the same style into one run, and sends
' each finished run through GOSUBLINEOUTKEI to the DXF and/or SXF writers. Merged ranges held in
' KETU are turned into CX1..CY2 by ParseRangeAddress, which shares CurrentLine and these
' coordinate fields with its callers. The other routines build A1-style range strings, keep a font
' table, and map alignment and orientation codes into AlignX, AlignY, RotationAngle and TATE.
Partial Friend Class TextLayoutForm
    Inherits Form

    Private Sub GOSUBNURIOUT()
        Exit Sub
    End Sub

    Private Sub GOSUBKEISENOUT()
        ' Y goes to YMAX+1, and the skip test below is limited to Y <= YMAX, so the last boundary
        ' is always visited even when it sits at the same position as the one before.
        For Y = 1 To YMAX + 1
            If PY(1, Y) = PY(1, Y - 1) And Y <= YMAX Then GoTo Next_Y
            ' SW1 is 1 while a run is open on this boundary and 0 otherwise.
            SW1 = 0
            ' Past the last column (X = XMAX+1), StateIndex is forced to 0, so any run still open
            ' on the row is closed at the right edge.
            For X = 1 To XMAX + 1
                If PX(1, X) = PX(1, X - 1) And X <= XMAX Then GoTo Next_X1
                CX1 = X : CY1 = Y
                If KETU(X, Y) > "" Then
                    ' If the cell above is part of the same merged range, this edge lies inside
                    ' the range and counts as having no line.
                    If KETU(X, Y - 1) = KETU(X, Y) Then
                        StateIndex = 0
                        GoTo Touroku1
                    End If
                    ' For a merged cell, ParseRangeAddress moves CX1 and CY1 to the range's first
                    ' cell, so the attribute read next is the range's own.
                    CurrentLine = KETU(X, Y) : ParseRangeAddress()
                End If
                ' CE holds values offset by 32768. Both ZOKU = 0 (CE = -32768) and ZOKU = 32768
                ' (CE = 0) mean there is no line. GOSUBLINECE is called before LineWriteMode,
                ' Weight and ColourCount are read below.
                ZOKU = CE(0, CX1, CY1) + 32768
                If ZOKU = 0 Or ZOKU = 32768 Or X > XMAX Then StateIndex = 0 Else GOSUBLINECE() : StateIndex = 1
Touroku1:
                If SW1 = 0 And StateIndex = 0 Then GoTo Next_X1
                ' A line starts after a gap, so the run begins at the corner formed by the
                ' previous column and row boundaries.
                If StateIndex > SW1 Then
                    StartX2 = PX(1, X - 1) : StartY2 = PY(1, Y - 1)
                Else
                    If SW1 > StateIndex Then
                    Else
                        ' Colour and line-mode differences only split a run when KETUSET is
                        ' nonzero. Weight is compared through LAYX, so two weights with the same
                        ' LAYX entry extend the current run.
                        If Math.Abs((SXLCQ1 - ColourCount) * KETUSET) > 0 Or Math.Abs((SXLSQ1 - LineWriteMode) * KETUSET) > 0 Then GoTo Touroku0
                        If LAYX(WEI1 + 4) = LAYX(Weight + 4) Then GoTo Next_X1
                    End If
Touroku0:
                    ' The run ends here. The three swaps, using CharAdvance as a temporary, put
                    ' the run's saved style into the live fields for output and keep the current
                    ' edge's style in SXLSQ1, WEI1 and SXLCQ1.
                    EndX = PX(1, X - 1) : EndY = PY(1, Y - 1)
                    CharAdvance = LineWriteMode : LineWriteMode = SXLSQ1 : SXLSQ1 = CharAdvance
                    CharAdvance = Weight : Weight = WEI1 : WEI1 = CharAdvance
                    CharAdvance = ColourCount : ColourCount = SXLCQ1 : SXLCQ1 = CharAdvance
                    ' The layer index is Weight+4. DxWeight is the weight text scaled by 100 and
                    ' rounded: 0.126 gives Int(13.1) = 13.
                    OUTLY = Weight + 4 : LineWeightIndex = LineWeightCodes(Weight)
                    DxWeight = Int(LineWeightStrings(LineWeightIndex) * 100 + 0.5)
                    GOSUBLINEOUTKEI()
                    ' CELMIGI and CELSITA hold the largest column and row at which any line was
                    ' drawn.
                    If X > CELMIGI Then CELMIGI = X
                    If Y > CELSITA Then CELSITA = Y
                    ' If the edge that ended the run has a line of its own (StateIndex = 1), a new
                    ' run starts at this end point with the style just saved in the *1 fields.
                    StartX2 = EndX : StartY2 = EndY : SW1 = StateIndex
                    GoTo Next_X1
                End If
                ' Saves the style of a newly opened run so the edges that follow can be compared
                ' against it.
                SW1 = 1 : SXLSQ1 = LineWriteMode : WEI1 = Weight : SXLCQ1 = ColourCount
Next_X1:
            Next X
Next_Y:
        Next Y
        ' The second pass handles vertical boundaries in the same way, using CE(1). Here an edge
        ' is inside a merge when the cell to its left belongs to the same range.
        For X = 1 To XMAX + 1
            If PX(1, X) = PX(1, X - 1) And X <= XMAX Then GoTo Next_X
            SW1 = 0
            For Y = 1 To YMAX + 1
                If PY(1, Y) = PY(1, Y - 1) And Y <= YMAX Then GoTo Next_Y2
                CX1 = X : CY1 = Y
                If KETU(X, Y) > "" Then
                    If KETU(X - 1, Y) = KETU(X, Y) Then
                        StateIndex = 0
                        GoTo Next_Y1
                    End If
                    CurrentLine = KETU(X, Y) : ParseRangeAddress()
                End If
                ZOKU = CE(1, CX1, CY1) + 32768
                If ZOKU = 0 Or ZOKU = 32768 Or Y > YMAX Then StateIndex = 0 Else GOSUBLINECE() : StateIndex = 1
Next_Y1:
                If SW1 = 0 And StateIndex = 0 Then GoTo Next_Y2
                If StateIndex > SW1 Then
                    StartX2 = PX(1, X - 1) : StartY2 = PY(1, Y - 1)
                Else
                    If SW1 > StateIndex Then
                    Else
                        If Math.Abs((SXLCQ1 - ColourCount) * KETUSET) > 0 Or Math.Abs((SXLSQ1 - LineWriteMode) * KETUSET) > 0 Then GoTo touroku
                        If LAYX(WEI1 + 4) = LAYX(Weight + 4) Then GoTo Next_Y2
                    End If
touroku:
                    EndX = PX(1, X - 1) : EndY = PY(1, Y - 1)
                    CharAdvance = LineWriteMode : LineWriteMode = SXLSQ1 : SXLSQ1 = CharAdvance
                    CharAdvance = Weight : Weight = WEI1 : WEI1 = CharAdvance
                    CharAdvance = ColourCount : ColourCount = SXLCQ1 : SXLCQ1 = CharAdvance
                    OUTLY = Weight + 4 : LineWeightIndex = LineWeightCodes(Weight)
                    DxWeight = Int(LineWeightStrings(LineWeightIndex) * 100 + 0.5)
                    GOSUBLINEOUTKEI()
                    If X > CELMIGI Then CELMIGI = X
                    If Y > CELSITA Then CELSITA = Y
                    StartX2 = EndX : StartY2 = EndY : SW1 = StateIndex
                    GoTo Next_Y2
                End If
                SW1 = 1 : SXLSQ1 = LineWriteMode : WEI1 = Weight : SXLCQ1 = ColourCount
Next_Y2:
            Next Y
Next_X:
        Next X
        ' The third pass draws per-cell lines without merging. Within a merged range, only the
        ' cell with no same-range neighbour to its left or above draws, and its line spans
        ' CX1..CX2 and CY1..CY2.
        For Y = 1 To YMAX
            SW1 = 0
            For X = 1 To XMAX
                CX1 = X : CY1 = Y
                CX2 = X : CY2 = Y
                If KETU(X, Y) > "" Then
                    If KETU(X - 1, Y) = KETU(X, Y) Or KETU(X, Y - 1) = KETU(X, Y) Then GoTo Next_X2
                    CurrentLine = KETU(X, Y) : ParseRangeAddress()
                End If
                ZOKU = CE(2, CX1, CY1) + 32768
                If ZOKU = 0 Or ZOKU = 32768 Then
                    StateIndex = 0
                Else
                    ' The CE(2) line runs from the left edge on the lower row boundary to the
                    ' right edge on the upper row boundary.
                    StartX2 = PX(1, CX1 - 1) : EndY = PY(1, CY1 - 1) : EndX = PX(1, CX2) : StartY2 = PY(1, CY2) : GOSUBLINECE() : GOSUBLINEOUTKEI()
                    If X > CELMIGI Then CELMIGI = X
                    If Y > CELSITA Then CELSITA = Y
                End If
                ZOKU = CE(3, CX1, CY1) + 32768
                If ZOKU = 0 Or ZOKU = 32768 Then
                    StateIndex = 0
                Else
                    ' The CE(3) line runs from the upper-left corner to the lower-right corner.
                    StartX2 = PX(1, CX1 - 1) : StartY2 = PY(1, CY1 - 1) : EndX = PX(1, CX2) : EndY = PY(1, CY2) : GOSUBLINECE() : GOSUBLINEOUTKEI()
                    If X > CELMIGI Then CELMIGI = X
                    If Y > CELSITA Then CELSITA = Y
                End If
Next_X2:
            Next X
        Next Y
    End Sub

    ''' <summary>
    ''' Sets up the plain (0,0)-(1,1) unit segment.
    ''' </summary>
    Private Sub GOSUBLIN()
        OI1 = 0 : OI2 = 0
        LLTYPE = 1
        GOSUBLINCONE()
    End Sub

    ''' <summary>
    ''' Builds a polyline in unit coordinates. PointCount is the index of the last point. With
    ''' LLTYPE other than 1 and OI2 = 0, OI1 = 0.5 gives (0,0), (0.5,0), (0.5,1), (1,1).
    ''' </summary>
    Private Sub GOSUBLINCONE()
        _closedFlag = 0 : PointsX(0) = 0 : PointsY(0) = 0
        If LLTYPE = 1 Then
            PointCount = 1
            PointsX(1) = 1 : PointsY(1) = 1
        Else
            PointsX(1) = OI1 : PointsY(1) = 0
            If OI2 = 0 Then
                PointCount = 3
                PointsX(2) = OI1 : PointsY(2) = 1 : PointsX(3) = 1 : PointsY(3) = 1
            Else
                PointCount = 5
                PointsX(2) = OI1 : PointsY(2) = OI2 : PointsX(3) = OI3 : PointsY(3) = OI2
                PointsX(4) = OI3 : PointsY(4) = 1
                PointsX(5) = 1 : PointsY(5) = 1
            End If
        End If
        GOSUBPOLYHENOUT()
    End Sub

    Private Sub GOSUBPOLYHENOUT()
        ' Fewer than three segments cannot enclose an area, so the shape is left open and
        ' unfilled.
        If PointCount < 3 Then _closedFlag = 0 : NURIC = 0
        GOSUBPOLYMI()
        '1ランク上でループ 040521
        GOSUBPOLY2()

    End Sub

    Private Sub GOSUBPOLY2()
Routine:

        ' A single segment goes straight to GOSUBLINEOUT without the duplicate check.
        If PointCount = 1 Then
            StartX2 = PointsX(0) : StartY2 = PointsY(0) : EndX = PointsX(1) : EndY = PointsY(1) : GOSUBLINEOUT() : Exit Sub
        End If
        If PointCount > 1 Then
            For CurrentIndex = 0 To PointCount - 1
                ' When a point repeats the next one, the later points shift down by one,
                ' PointCount drops, and the scan restarts from the top.
                If PointsX(CurrentIndex) = PointsX(CurrentIndex + 1) And PointsY(CurrentIndex) = PointsY(CurrentIndex + 1) Then
                    For InnerIndex = CurrentIndex + 1 To PointCount - 1
                        PointsX(InnerIndex) = PointsX(InnerIndex + 1) : PointsY(InnerIndex) = PointsY(InnerIndex + 1)
                    Next InnerIndex
                    PointCount = PointCount - 1 : GoTo Routine
                End If
            Next CurrentIndex
            GOSUBPOLYOUT()
        End If
    End Sub

    Private Sub GOSUBLINEOUTKEI()
        ' The DXF and SXF outputs are enabled separately, so a line may go to both. The DXF
        ' linetype is found through two lookups, first the code and then the style name.
        If DxfOutputEnabled = 1 Then
            _dxfLayer = LayerNames(OUTLY)
            _dxfLineStyle = DxfLineStyles(DxfLineStyleCodes(LineWriteMode)) : DxfColor = DxfColorCodes(ColourCount)
            GOSUBDXLINE()
        End If
        If SxfOutputEnabled = 1 Then GOSUBSXLINE()
    End Sub

    Private Sub GOSUBROWS()
        ' Builds a whole-column range, for example "C:C".
        BuildColumnLetter() : RANG = XCEL & ":" & XCEL
    End Sub

    Private Sub GOSUBCOLU()
        ' Builds a whole-row range, for example "5:5".
        RANG = Format(Y, "") & ":" & Format(Y, "#")
    End Sub

    Private Sub GOSUBCELL()
        BuildColumnLetter()
        ' The row is clamped to YMAX, and the column is clamped to XMAX by BuildColumnLetter,
        ' giving an absolute address such as "$C$5".
        CY = Y : If CY > YMAX Then CY = YMAX
        RANG = "$" & XCEL & "$" & Format(CY, "#")
    End Sub

    Private Sub BuildColumnLetter()
        CX = X : If CX > XMAX Then CX = XMAX
        ' Up to two letters are produced. X = 28 gives (27\26) = 1, which is "A", and 27 Mod 26 =
        ' 1, which is "B", so the result is "AB".
        If CX < 27 Then XCEL = Chr(CX + 64) Else XCEL = Chr((CX - 1) \ 26 + 64) & Chr((CX - 1) Mod 26 + 65)
    End Sub

    Private Sub GOSUBCELLNC()
        CX = X
        ' Unlike GOSUBCELL, this routine does not clamp to XMAX. Past XMAX, the column is limited
        ' to 256 or 676 depending on _excelVersion.
        If CX > XMAX Then
            If _excelVersion <= 11 And CX > 256 Then CX = 256
            If _excelVersion >= 12 And CX > 676 Then CX = 676
        End If
        If CX < 27 Then XCEL = Chr(CX + 64) Else XCEL = Chr((CX - 1) \ 26 + 64) & Chr((CX - 1) Mod 26 + 65)
        CY = Y
        RANG = "$" & XCEL & "$" & Format(CY, "#")
    End Sub

    Private Sub ParseCellReferenceText()
        ' Keeps only the text after the first colon, so a range is reduced to its second cell.
        If InStr(CurrentLine, ":") > 0 Then CurrentLine = Microsoft.VisualBasic.Right(CurrentLine, Len(CurrentLine) - InStr(CurrentLine, ":"))
        ParseCellAddress()
    End Sub

    Private Sub ParseCellAddress()
        ' Expects "$col$row". For "$AB$12", the second "$" is at position 4, so SX = "AB" and SY =
        ' "12". CX1 is then 2 + 1*26 = 28.
        SX = Mid(CurrentLine, 2, InStr(2, CurrentLine, "$") - 2) : SY = Microsoft.VisualBasic.Right(CurrentLine, Len(CurrentLine) - Len(SX) - 2)
        CX1 = Asc(Microsoft.VisualBasic.Right(SX, 1)) - 64
        If Len(SX) > 1 Then CX1 = CX1 + (Asc(Microsoft.VisualBasic.Left(SX, 1)) - 64) * 26
        If CX1 > XMAX + 1 Then CX1 = XMAX + 1
        CY1 = Val(SY)
        If CY1 > YMAX + 1 Then CY1 = YMAX + 1
    End Sub

    Private Sub ParseRangeAddress()
        _lookupKey = CurrentLine
        ' The part after the colon is parsed first into CX2 and CY2, because ParseCellAddress
        ' overwrites CX1 and CY1. The input must contain a colon.
        CurrentLine = Microsoft.VisualBasic.Right(_lookupKey, Len(_lookupKey) - InStr(_lookupKey, ":")) : ParseCellAddress() : CX2 = CX1 : CY2 = CY1
        CurrentLine = Microsoft.VisualBasic.Left(_lookupKey, InStr(_lookupKey, ":") - 1) : ParseCellAddress()
        CurrentLine = _lookupKey
        If CX2 > XMAX Then CX2 = XMAX
        If CY2 > YMAX Then CY2 = YMAX
    End Sub

    Private Sub GOSUBFONTNO()
        If TATE = 1 And FONTA = 1 Then '縦書き時は先頭に@挿入
            If Microsoft.VisualBasic.Left(CurrentFont, 1) <> "@" Then CurrentFont = "@" & CurrentFont
        End If
        ' Font substitution is applied unless PCUT is nonzero.
        If PCUT = 0 Then GOSUBPCUT()
        For SFO = 1 To FontCount
            If FontNames(SFO) = CurrentFont Then Exit Sub
        Next SFO
        ' SFO returns the font's index. When the table already holds 1024 names, no entry is added
        ' and SFO is left at the last one.
        If FontCount < 1024 Then FontCount = FontCount + 1 : FontNames(FontCount) = CurrentFont
        SFO = FontCount
    End Sub

    Private Sub GOSUBPCUT()
        For CurrentIndex = 1 To PRFONTN
            ' The first matching PRFONT entry wins. A name starting with "@" also matches without
            ' the "@", and the "@" is kept on the replacement.
            If CurrentFont = PRFONT(0, CurrentIndex) Then CurrentFont = PRFONT(1, CurrentIndex) : Exit Sub
            If Microsoft.VisualBasic.Left(CurrentFont, 1) = "@" And Microsoft.VisualBasic.Right(CurrentFont, Len(CurrentFont) - 1) = PRFONT(0, CurrentIndex) Then CurrentFont = "@" & PRFONT(1, CurrentIndex) : Exit Sub
            ' An entry whose source name contains "全て" ("all") replaces any font not matched by an
            ' earlier entry.
            If InStr(PRFONT(0, CurrentIndex), "全て") > 0 Then
                If Microsoft.VisualBasic.Left(CurrentFont, 1) = "@" Then
                    CurrentFont = "@" & PRFONT(1, CurrentIndex)
                Else : CurrentFont = PRFONT(1, CurrentIndex)
                End If
                Exit Sub
            End If
        Next CurrentIndex
    End Sub

    Private Sub GOSUBFONTSTY()
        ' The bold and italic flags are set when FONTSTY contains "太字" or "斜体".
        If InStr(FONTSTY, "太字") > 0 Then TEXFUTO = 1 Else TEXFUTO = 0
        If InStr(FONTSTY, "斜体") > 0 Then TEXITA = 1 Else TEXITA = 0
    End Sub

    Private Sub GOSUBFONTPOZY()
        ' For horizontal text, AlignY follows the vertical alignment. For vertical text in a
        ' figure, it follows FONTPOZX, because the axes swap.
        If FigureFlag = 0 Or TATE = 0 Then
            If FONTPOZY = XLBOTTOM Then AlignY = 2 : Exit Sub
            If FONTPOZY = XLCENTER Then AlignY = 1 : Exit Sub
            If FONTPOZY = XLDISTRIBUTED Then
                If TATE = 1 Then AlignY = 3 Else AlignY = 1
                Exit Sub
            End If
            If FONTPOZY = XLJUSTIFY Then
                If TATE = 1 Then AlignY = 3 Else AlignY = 0
                Exit Sub
            End If
            AlignY = 0 : Exit Sub
        End If
        If FONTPOZX = XLRIGHT Then AlignY = 2 : Exit Sub
        If FONTPOZX = XLCENTER Then AlignY = 1 : Exit Sub
        If FONTPOZX = XLDISTRIBUTED Or FONTPOZX = -5002 Then
            If TATE = 1 Then AlignY = 3 Else AlignY = 1
            Exit Sub
        End If
        If FONTPOZX = XLJUSTIFY Then
            If TATE = 1 Then AlignY = 3 Else AlignY = 0
            Exit Sub
        End If
        AlignY = 0 : Exit Sub
    End Sub

    Private Sub GOSUBFONTPOZX()
        ' AlignX takes its codes (0 to 4) from FONTPOZX for horizontal text. For vertical text in
        ' a figure, it takes them mostly from FONTPOZY.
        If FigureFlag = 0 Or TATE = 0 Then
            If FONTPOZX = 1 Then AlignX = 4 : Exit Sub
            If FONTPOZX = XLLEFT Then AlignX = 0 : Exit Sub
            If FONTPOZX = XLCENTER Then AlignX = 1 : Exit Sub
            If FONTPOZX = XLRIGHT Then AlignX = 2 : Exit Sub
            If FONTPOZX = 7 Then AlignX = 1 : Exit Sub
            If FONTPOZX = XLDISTRIBUTED Or FONTPOZX = -5002 Then
                If TATE = 0 Then AlignX = 3 Else AlignX = 1
                Exit Sub
            End If
            If FONTPOZX = XLJUSTIFY Then
                If TATE = 0 Then AlignX = 3 Else AlignX = 2
                Exit Sub
            End If
            AlignX = 0 : Exit Sub
        End If
        If FONTPOZY = 1 Then AlignX = 4 : Exit Sub
        If FONTPOZY = XLTOP Then AlignX = 0 : Exit Sub
        If FONTPOZY = XLCENTER Then AlignX = 1 : Exit Sub
        If FONTPOZY = XLBOTTOM Then AlignX = 2 : Exit Sub
        If FONTPOZX = 7 Then AlignX = 1 : Exit Sub
        If FONTPOZY = XLDISTRIBUTED Or FONTPOZX = -5002 Then
            If TATE = 0 Then AlignX = 3 Else AlignX = 1
            Exit Sub
        End If
        If FONTPOZY = XLJUSTIFY Then
            If TATE = 0 Then AlignX = 3 Else AlignX = 2
            Exit Sub
        End If
        AlignX = 0 : Exit Sub
    End Sub

    Private Sub GOSUBTATEKAI()
        ' With an "@" font, each orientation constant sets both the angle and TATE, and XLVERTICAL
        ' ends up with TATE 0.
        If Microsoft.VisualBasic.Left(CurrentFont, 1) = "@" Then
            If RotationAngle = XLDOWNWARD Then
                RotationAngle = 0 : TATE = 1 : Exit Sub
            End If
            If RotationAngle = XLUPWARD Then
                RotationAngle = 180 : TATE = 1 : Exit Sub
            End If
            If RotationAngle = XLHORIZONTAL Then
                RotationAngle = 90 : TATE = 1 : Exit Sub
            End If
            If RotationAngle = XLVERTICAL Then
                RotationAngle = -90 : TATE = 0 : Exit Sub
            End If
        End If
        If RotationAngle = XLVERTICAL Then
            RotationAngle = 0 : TATE = 1 : Exit Sub
        End If
        TATE = 0
        If RotationAngle = XLHORIZONTAL Then RotationAngle = 0 : Exit Sub
        If RotationAngle = XLUPWARD Then RotationAngle = 90 : Exit Sub
        If RotationAngle = XLDOWNWARD Then RotationAngle = -90 : Exit Sub
        ' Numeric angles outside -180..180 are reset to 0.
        If -180 > RotationAngle Or RotationAngle > 180 Then RotationAngle = 0
    End Sub

    Private Sub GOSUBCELINE()
        If StyleType = XLNONE Then ZOKU = 0 : Exit Sub
        ApplyLineFlags()
        ' The line style is packed after ApplyLineFlags. LineWriteMode 2, Weight 3 and ColourCount
        ' 5 give 1 + 48 + 1024 = 1073.
        ZOKU = LineWriteMode - 1 + Weight * 16 + (ColourCount - 1) * 256
    End Sub

End Class
