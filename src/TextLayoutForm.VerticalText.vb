' Works out where a run of text sits inside a box (BoxLeft/BoxRight/BoxTop/BoxBottom) and writes
' it to SXF and/or DXF output, with optional strike line, underline and ruby characters.
' GOSUBTEXPTATE is the entry point: it resets the size, measures the text through GOSUBTEXC and
' GOSUBTEXTLEN, picks a placement routine from AlignY and AlignX, derives the text's centreline
' and hands off to GOSUBTEXTOUT. GOSUBTEXTOUT computes ruby positions, applies aspect ratio and
' rounding, emits the text and then the decorations and ruby. Every routine exchanges data through
' shared form fields (StartX2/StartY2/EndX/EndY, CenterX/CenterY/TextEndX/TextEndY, TLEN,
' TextHeight, TextWidth, SavedStartX/SavedStartY), so the call order matters.
Option Strict Off
Option Explicit On
Partial Friend Class TextLayoutForm
	Inherits System.Windows.Forms.Form

    '段落点計算用

    '段落点計算用

    Private Sub GOSUBYOKOSITAMIGI()

        '段落点の決定

        PlacementRow = 2
        PlacementColumn = 1 '段落点の決定

        ' The end point sits XOffset plus the indent inside BoxRight; TEXIND*INDPOINT is treated
        ' as points and turned into millimetres by 25.4/72, e.g. 10 pt gives about 3.53.
        EndX = BoxRight - XOffset - TEXIND * INDPOINT * 25.4 / 72
        '段落点の決定

        EndY = BoxTop - YOffset
        ' The start point lies one text length back from the end along the x share COSKAI.
        StartX2 = EndX - TLEN * COSKAI
        StartY2 = EndY
        '文字列座標値決定

        If FigureFlag = 1 Then
            ' With FigureFlag = 1 the rotation corrections are skipped and both points stay on the
            ' BoxTop - YOffset line.
            Exit Sub
        End If
        '文字列座標値決定

        If RotationAngle < 0 Then
            ' A negative rotation lowers the start by the text's vertical extent |TLEN*SINKAI|; a
            ' positive one lowers the end instead.
            StartY2 = StartY2 - Math.Abs(TLEN * SINKAI)
        End If
        '文字列座標値決定

        If RotationAngle > 0 Then
            EndY = EndY - Math.Abs(TLEN * SINKAI)
        End If

    End Sub

    ''' <summary>
    ''' Spans the text from the left indent to the right indent on the BoxTop - YOffset line,
    ''' applies the same rotation corrections, then records the start for the SXF output.
    ''' </summary>
    Private Sub GOSUBYOKOSITAKIN()

        '段落点の決定

        PlacementRow = 5
        PlacementColumn = 0 '段落点の決定

        StartX2 = BoxLeft + XOffset + TEXIND * INDPOINT * 25.4 / 72
        '段落点の決定

        StartY2 = BoxTop - YOffset
        EndX = BoxRight - XOffset - TEXIND * INDPOINT * 25.4 / 72
        '段落点の決定

        EndY = StartY2
        '文字列座標値決定

        If FigureFlag = 1 Then
        Else
            '文字列座標値決定

            If RotationAngle < 0 Then
                StartY2 = StartY2 - Math.Abs(TLEN * SINKAI)
            End If
            '文字列座標値決定

            If RotationAngle > 0 Then
                EndY = EndY - Math.Abs(TLEN * SINKAI)
            End If
        End If
        '(30/11/12)
        SavedStartX = StartX2
        ' GOSUBTEXTOUT copies SavedStartX/SavedStartY into StartX/StartY as the SXF insertion
        ' point.
        SavedStartY = StartY2

    End Sub

    ''' <summary>
    ''' Entry routine: measures the text, places it by alignment, derives the centreline, adjusts
    ''' the DXF anchor for some fonts, then writes everything through GOSUBTEXTOUT.
    ''' </summary>
    Private Sub GOSUBTEXPTATE()


        If TextContent = "" Then
            Exit Sub
        End If
        '文字種，文字間隔の処理

        If AlignX = 3 Then
            ' AlignX 3 is handled as 1 from here on.
            AlignX = 1


        End If
        '文字種，文字間隔の処理

        If AlignY = 3 And Acad2000Flag = 0 Then
            ' AlignY 3 is kept only when Acad2000Flag is nonzero; otherwise it falls back to 0.
            AlignY = 0
        End If
        ' TextHeight is reset because GOSUBTEXTOUT scales it in place; without the reset, repeated
        ' calls would compound the ratio.
        TextHeight = MAINTH

        'START18/
        Call GOSUBTEXC()

        ' Main-text font, weight, italic setting and colour; GOSUBFURIOUT later replaces them with
        ' the ruby settings.
        CurrentFont = MAINFONT
        TEXFUTO = MAINFUTO
        TEXITA = MAINITA
        ColourCount = MAINCOL
        ' GOSUBFURIXYS reads these saved values to detect stretched (value 3) layout.
        SavedAlignX = AlignX
        SavedAlignY = AlignY


        ' AlignY picks the row (0 to 3) and AlignX the column (0 to 2); any other pair falls back
        ' to centre/centre and rewrites both values to 1.
        If AlignY = 0 And AlignX = 0 Then

            Call GOSUBTATEUEHIDARI()

        ElseIf AlignY = 0 And AlignX = 1 Then

            Call GOSUBTATEUENAKA()

        ElseIf AlignY = 0 And AlignX = 2 Then

            Call GOSUBTATEUEMIGI()

        ElseIf AlignY = 1 And AlignX = 0 Then

            Call GOSUBTATENAKAHIDARI()

        ElseIf AlignY = 1 And AlignX = 1 Then

            Call GOSUBTATENAKANAKA()

        ElseIf AlignY = 1 And AlignX = 2 Then

            Call GOSUBTATENAKAMIGI()

        ElseIf AlignY = 2 And AlignX = 0 Then

            Call GOSUBTATESITAHIDARI()

        ElseIf AlignY = 2 And AlignX = 1 Then

            Call GOSUBTATESITANAKA()

        ElseIf AlignY = 2 And AlignX = 2 Then

            Call GOSUBTATESITAMIGI()

        ElseIf AlignY = 3 And AlignX = 0 Then

            Call GOSUBTATEKINHIDARI()
            ' The stretched routines set SavedStartX/SavedStartY themselves, so the jump skips the
            ' default below, which would overwrite them.
            GoTo LL

        ElseIf AlignY = 3 And AlignX = 1 Then

            Call GOSUBTATEKINNAKA()
            GoTo LL

        ElseIf AlignY = 3 And AlignX = 2 Then

            Call GOSUBTATEKINMIGI()
            GoTo LL

        Else
            AlignY = 1
            AlignX = 1
            Call GOSUBTATENAKANAKA()
        End If

        ' For every non-stretched placement the SXF insertion point is the computed end point.
        SavedStartX = EndX
        SavedStartY = EndY
LL:
        ' Centreline: half a height across from the start, then TLEN along (SINKAI, COSKAI); with
        ' SINKAI = 0 and COSKAI = 1, TextEnd = (CenterX, CenterY + TLEN).
        CenterX = StartX2 + TextHeight / 2
        CenterY = StartY2
        TextEndX = CenterX + TLEN * SINKAI
        TextEndY = CenterY + TLEN * COSKAI
        ' Moves the DXF anchor to the middle of the character width for the chosen column and
        ' resets PlacementColumn to 0; this runs after the centreline is set, so strike, underline
        ' and ruby keep the earlier x.
        If Acad2000Flag < 1 Or STROKEFONT = 1 Then
            '           文字列座標値決定
            If PlacementColumn = 1 Then
                PlacementColumn = 0
                ' Column 1: anchor half a character width inside the left edge, with both points
                ' on the same x.
                EndX = BoxLeft + XOffset + TextWidth / 2
                StartX2 = EndX
            End If

            If PlacementColumn = 2 Then
                PlacementColumn = 0
                StartX2 = EndX
            End If

            If PlacementColumn = 3 Then
                PlacementColumn = 0
                ' Column 3: anchor half a character width inside the right edge.
                EndX = BoxRight - XOffset - TextWidth / 2
                StartX2 = EndX

            End If
        End If
        ' GOSUBTEXTOUT consumes every coordinate set above.
        Call GOSUBTEXTOUT()

    End Sub

    ''' <summary>
    ''' Row 0 routines anchor EndY at BoxBottom + YOffset + indent with StartY2 equal to it; this
    ''' one puts both x values on the left inner edge.
    ''' </summary>
    Private Sub GOSUBTATEUEHIDARI()


        PlacementRow = 0
        PlacementColumn = 1

        EndX = BoxLeft + XOffset
        EndY = BoxBottom + YOffset + TEXIND * INDPOINT * 25.4 / 72
        StartX2 = EndX
        StartY2 = EndY

        If FigureFlag = 1 Then
            Exit Sub
        End If
        If RotationAngle < 0 Then
            ' A negative rotation shifts both x values by the sideways run TLEN*SINKAI.
            EndX = EndX - TLEN * SINKAI
            StartX2 = EndX
        End If


    End Sub

    Private Sub GOSUBTATEUENAKA()


        PlacementRow = 0
        PlacementColumn = 2

        EndX = (BoxLeft + BoxRight) / 2
        EndY = BoxBottom + YOffset + TEXIND * INDPOINT * 25.4 / 72
        ' Centred column: StartX2 sits half a height left of the box's middle.
        StartX2 = EndX - TextHeight / 2
        StartY2 = EndY

        If FigureFlag = 1 Then
            Exit Sub
        End If
        ' Unless FigureFlag is 1, both x values move by half the sideways run so the rotated text
        ' stays centred.
        StartX2 = StartX2 - TLEN * SINKAI / 2
        EndX = EndX - TLEN * SINKAI / 2


    End Sub

    Private Sub GOSUBTATEUEMIGI()

        PlacementRow = 0
        PlacementColumn = 3

        EndX = BoxRight - XOffset
        EndY = BoxBottom + YOffset + TEXIND * INDPOINT * 25.4 / 72
        ' Right column: StartX2 is one full height left of the edge so the characters fit inside.
        StartX2 = EndX - TextHeight
        StartY2 = EndY

        If FigureFlag = 1 Then
            Exit Sub
        End If
        If RotationAngle > 0 Then
            EndX = EndX - TLEN * SINKAI
            StartX2 = EndX - TextHeight
        End If

    End Sub

    Private Sub GOSUBTATENAKAHIDARI()

        PlacementRow = 1
        PlacementColumn = 1

        EndX = BoxLeft + XOffset
        EndY = (BoxTop + BoxBottom) / 2
        StartX2 = EndX
        ' Row 1 centres vertically: the start is half the projected length TLEN/2*COSKAI below the
        ' middle.
        StartY2 = EndY - TLEN / 2 * COSKAI

        If FigureFlag = 1 Then
            Exit Sub
        End If
        If RotationAngle <> 0 Then
            ' For any rotation EndX moves right by half of |TLEN*SINKAI|; a negative rotation also
            ' moves StartX2 by the full amount.
            CharAdvance = Math.Abs(TLEN * SINKAI)
            EndX = EndX + Math.Abs(TLEN * SINKAI) / 2
        End If

        If RotationAngle < 0 Then
            CharAdvance = Math.Abs(TLEN * SINKAI)
            StartX2 = StartX2 + Math.Abs(TLEN * SINKAI)
        End If


    End Sub

    Private Sub GOSUBTATENAKANAKA()

        PlacementRow = 1
        PlacementColumn = 2

        EndX = (BoxRight + BoxLeft) / 2
        EndY = (BoxTop + BoxBottom) / 2
        ' Centre/centre has no FigureFlag test, so the rotation offsets always apply when
        ' RotationAngle is nonzero.
        StartX2 = EndX - TextWidth / 2

        If RotationAngle <> 0 Then
            StartX2 = StartX2 - TLEN / 2 * SINKAI
        End If

        ' Unrotated text uses TLEN/2; rotated text uses the projected TLEN/2*COSKAI.
        StartY2 = EndY - TLEN / 2

        If RotationAngle <> 0 Then
            StartY2 = EndY - TLEN / 2 * COSKAI
        End If


    End Sub

    Private Sub GOSUBTATENAKAMIGI()

        PlacementRow = 1
        PlacementColumn = 3

        EndX = BoxRight - XOffset
        EndY = (BoxTop + BoxBottom) / 2
        StartX2 = EndX - TextWidth
        StartY2 = EndY - TLEN / 2

        If FigureFlag = 1 Then
            Exit Sub
        End If
        ' A positive rotation moves the start left by the full sideways run, and any rotation
        ' pulls EndX in by half of it.
        If RotationAngle > 0 Then
            StartX2 = StartX2 - TLEN * SINKAI
        End If


        If RotationAngle <> 0 Then
            EndX = EndX - Math.Abs(TLEN * SINKAI) / 2
        End If

    End Sub

    Private Sub GOSUBTATESITAHIDARI()

        PlacementRow = 2
        PlacementColumn = 1

        EndX = BoxLeft + XOffset
        ' Row 2 anchors EndY at BoxTop - YOffset - indent and starts one projected length below,
        ' so the text ends at that line.
        EndY = BoxTop - YOffset - TEXIND * INDPOINT * 25.4 / 72
        StartX2 = EndX
        StartY2 = EndY - TLEN * COSKAI

        If FigureFlag = 1 Then
            Exit Sub
        End If
        If RotationAngle > 0 Then
            EndX = EndX + TLEN * SINKAI
        End If
        If RotationAngle < 0 Then
            StartX2 = StartX2 - TLEN * SINKAI
        End If


    End Sub

    Private Sub GOSUBTATESITANAKA()

        PlacementRow = 2
        PlacementColumn = 2

        EndX = (BoxRight + BoxLeft) / 2
        EndY = BoxTop - YOffset - TEXIND * INDPOINT * 25.4 / 72
        StartX2 = EndX - TextWidth / 2
        StartY2 = EndY - TLEN * COSKAI

        If FigureFlag = 1 Then
            Exit Sub
        End If
        ' Centred column: start and end move apart by half the sideways run each.
        StartX2 = StartX2 - TLEN * SINKAI / 2
        EndX = EndX + TLEN * SINKAI / 2

    End Sub

    Private Sub GOSUBTATESITAMIGI()

        PlacementRow = 2
        PlacementColumn = 3

        EndX = BoxRight - XOffset
        EndY = BoxTop - YOffset - TEXIND * INDPOINT * 25.4 / 72
        StartX2 = EndX - TextWidth
        StartY2 = EndY - TLEN * COSKAI

        If FigureFlag = 1 Then
            Exit Sub
        End If
        ' Right column mirrors the left one: a negative rotation moves EndX, a positive one moves
        ' StartX2.
        If RotationAngle < 0 Then
            EndX = EndX + TLEN * SINKAI
        End If
        If RotationAngle > 0 Then
            StartX2 = StartX2 - TLEN * SINKAI
        End If

    End Sub

    ''' <summary>
    ''' Stretched left column: the text spans from the bottom indent to the top indent,
    ''' GOSUBTATEMANOBI derives the spacing from that span, and the start becomes the SXF insertion
    ''' point.
    ''' </summary>
    Private Sub GOSUBTATEKINHIDARI()

        SavedStartY = BoxBottom + YOffset
        SavedStartX = BoxLeft + XOffset

        PlacementRow = 5
        PlacementColumn = 1

        StartX2 = BoxLeft + XOffset
        StartY2 = BoxBottom + YOffset + TEXIND * INDPOINT * 25.4 / 72
        EndX = StartX2
        EndY = BoxTop - YOffset - TEXIND * INDPOINT * 25.4 / 72

        If FigureFlag = 1 Then
        Else
            If RotationAngle < 0 Then
                StartX2 = StartX2 - TLEN * SINKAI
            End If

            If RotationAngle > 0 Then
                EndX = EndX + TLEN * SINKAI
            End If
        End If

        ' This must follow the rotation corrections because it measures the final start-to-end
        ' distance.
        Call GOSUBTATEMANOBI()

        SavedStartX = StartX2
        SavedStartY = StartY2
    End Sub

    Private Sub GOSUBTATEKINNAKA()

        SavedStartY = BoxBottom + YOffset

        PlacementRow = 5
        PlacementColumn = 1

        ' Stretched centre column: the start sits half a character width left of the box's middle.
        StartX2 = (BoxLeft + BoxRight) / 2 - TextWidth / 2
        StartY2 = BoxBottom + YOffset + TEXIND * INDPOINT * 25.4 / 72
        EndX = StartX2
        EndY = BoxTop - YOffset - TEXIND * INDPOINT * 25.4 / 72

        If FigureFlag = 1 Then
        Else
            If RotationAngle <> 0 Then
                StartX2 = StartX2 - TLEN * SINKAI / 2
                EndX = EndX + TLEN * SINKAI / 2
            End If
        End If

        Call GOSUBTATEMANOBI()

        ' The SXF insertion point is the character's horizontal centre.
        SavedStartX = StartX2 + TextWidth / 2
        SavedStartY = StartY2
    End Sub

    Private Sub GOSUBTATEKINMIGI()

        PlacementRow = 5
        PlacementColumn = 1

        StartX2 = BoxRight - XOffset - TextWidth
        StartY2 = BoxBottom + YOffset + TEXIND * INDPOINT * 25.4 / 72
        EndX = StartX2
        EndY = BoxTop - YOffset - TEXIND * INDPOINT * 25.4 / 72

        If FigureFlag = 1 Then
        Else
            If RotationAngle > 0 Then
                StartX2 = StartX2 - TLEN * SINKAI
            End If

            If RotationAngle < 0 Then
                EndX = EndX + TLEN * SINKAI
            End If
        End If

        Call GOSUBTATEMANOBI()

        ' Right column: the SXF insertion point is the character's right side.
        SavedStartX = StartX2 + TextWidth
        SavedStartY = StartY2
    End Sub

    ''' <summary>
    ''' ScaledSpacing is the span length divided by the pitched length factor; e.g. 4 full-width
    ''' characters with MPICH 1.2 give 4*1.2 - 1*0.2 = 4.6, so a 46 span yields 10. CharFactorA is
    ''' the last character's factor from GOSUBTEXTLEN.
    ''' </summary>
    Private Sub GOSUBTATEMANOBI()

        '段間隔２６０％詳細図対応11/04/03

        ScaledSpacing = Math.Sqrt((EndX - StartX2) ^ 2 + (EndY - StartY2) ^ 2) / (LengthFactorA * MPICH - CharFactorA * (MPICH - 1))

    End Sub

    ''' <summary>
    ''' Scales sizes, emits the text to SXF/DXF, then the strike line, underline and ruby, keeping
    ''' OUTLY and FigureFlag as they were on entry.
    ''' </summary>
    Private Sub GOSUBTEXTOUT()


        If TextContent = "" Then
            Exit Sub
        End If

        ' Ruby positions are computed first, while CenterX/CenterY/TextEndX/TextEndY still hold
        ' the centreline from GOSUBTEXPTATE; GOSUBFURIOUT later reads FURIXY.
        Call GOSUBFURIXY()

        StartX = SavedStartX
        StartY = SavedStartY
        SegmentAdvance = LengthFactorA
        SegmentCharFactor = CharFactorA
        SLLA = LineLengthFactor

        STLEN = TLEN

        DxStartX = StartX2

        DxStartY = StartY2

        DxEndX = EndX

        DxEndY = EndY

        ' Centre-minus-end offsets; GOSUBFURIOUT rescales them to the ruby size.
        CellOffsetX = CenterX - TextEndX

        DYCL = CenterY - TextEndY

        SDTEX = TextContent

        CharWidth = TextWidth

        ' With the count equal to the length, the jump to SEGOUT writes the whole string as one
        ' segment.
        SegmentCharCount = Len(TextContent)

        GoTo SEGOUT

NEXTCHAR:
        CurrentChar = Mid(TextContent, SegmentCharCount + 1, 1)

        Call GOSUBZENHAN()

        '文字列の先頭or修飾文字列

        If SDTEX = "" Then
            SegmentCharFactor = CharAdvance

            SegmentAdvance = 0
        End If


        '間隔が同じ間同じ文字種しか認めない

        If SegmentCharFactor = CharAdvance Then
            SegmentCharCount = SegmentCharCount + 1
            SDTEX = SDTEX & CurrentChar
            SegmentAdvance = SegmentAdvance + CharAdvance
            If SegmentCharCount < Len(TextContent) Then
                GoTo NEXTCHAR
            End If
        End If

SEGOUT:
        '縦横比を掛ける

        CharAdvance = TextHeight
        ' The pre-scaling height and width are kept so STLEN can be rescaled by how much rounding
        ' changed them.
        PreviousWidth = TextWidth
        If TATE = 0 Then
            ' TATE = 0 uses the horizontal ratio; any other TATE value uses the vertical one.
            TextHeight = TextHeight * HorizontalRatio2
            '段間隔２６０％詳細図対応11/04/03

            CharWidth = CharWidth * HorizontalRatio2

            TextWidth = TextWidth * HorizontalRatio2
        Else
            TextHeight = TextHeight * VerticalRatio2
            '段間隔２６０％詳細図対応11/04/03
            CharWidth = CharWidth * VerticalRatio2

            TextWidth = TextWidth * VerticalRatio2
        End If

        If SEIDOM > 0 Then
            ' Rounds to the nearest multiple of SEIDOM, e.g. 3.7 with SEIDOM 0.5 gives Int(7.9) =
            ' 7, so 3.5.
            TextHeight = Int(TextHeight / SEIDOM + 0.5) * SEIDOM
            '段間隔２６０％詳細図対応11/04/03
            CharWidth = Int(CharWidth / SEIDOM + 0.5) * SEIDOM

            TextWidth = Int(TextWidth / SEIDOM + 0.5) * SEIDOM
            If TATE = 0 Then

                ' Stretched text only has its length snapped; otherwise the length is first scaled
                ' by the rounded-to-old width ratio, e.g. 40 * 3.5/3.7 is about 37.84, which snaps
                ' to 38.
                If AlignX = 3 Then
                    STLEN = Int(STLEN / SEIDOM + 0.5) * SEIDOM
                Else
                    STLEN = Int(STLEN * TextWidth / PreviousWidth / SEIDOM + 0.5) * SEIDOM

                End If

            Else

                If AlignY = 3 Then
                    STLEN = Int(STLEN / SEIDOM + 0.5) * SEIDOM
                Else
                    ' The vertical case uses the height ratio, with CharAdvance holding the old
                    ' height.
                    STLEN = Int(STLEN * TextHeight / CharAdvance / SEIDOM + 0.5) * SEIDOM
                End If
            End If
        Else
            If TATE = 0 Then
                ' Without snapping, the length takes the same aspect ratio as the sizes.
                STLEN = STLEN * HorizontalRatio2
            Else
                STLEN = STLEN * VerticalRatio2
            End If
        End If

        If SxfOutputEnabled = 1 Then
            Call GOSUBSXTEXT()
        End If
        If DxfOutputEnabled = 1 Then
            Call GOSUBDXTEXT()
        End If

        ' SUMILA keeps a running total of the emitted advance factors.
        SUMILA = SUMILA + SegmentAdvance

        If SegmentCharCount < Len(TextContent) Then
            SDTEX = ""
            GoTo NEXTCHAR
        End If
        ' OUTLY is parked in SavedValue while the strike and underline are written on layer
        ' 11. It must be restored before SavedValue is reused to hold FigureFlag;
        ' swapping these steps would lose OUTLY.
        SavedValue = OUTLY
        OUTLY = 11
        If StrikeFlag > 0 Then
            Call GOSUBTXTSTR()
        End If
        '7/25
        If TXTUND > 0 Then
            Call GOSUBTXTUND()
        End If
        OUTLY = SavedValue
        SavedValue = FigureFlag
        ' FigureFlag is forced to 1 while ruby is written and restored afterwards.
        FigureFlag = 1

        If FURINN > 0 Then
            Call GOSUBFURIOUT()
        End If

        FigureFlag = SavedValue

    End Sub

    Private Sub GOSUBZENHAN()

        ' Asc codes 1 to 255 count as half width (0.5); all others, including 0 and negative
        ' codes, count as 1.
        If 0 < Asc(CurrentChar) And Asc(CurrentChar) < &H100S Then
            CharAdvance = 0.5

        Else

            CharAdvance = 1
        End If

    End Sub

    Private Sub GOSUBTXTSTR()


        ' The strike line runs along the centreline computed in GOSUBTEXPTATE.
        StartX2 = CenterX
        StartY2 = CenterY
        EndX = TextEndX
        EndY = TextEndY
        LineWriteMode = 1
        ' The weight code comes from LineWeightCodes(3), its usage is flagged, and DxWeight is the
        ' weight times 100 rounded, e.g. 0.35 gives 35.
        LineWeightIndex = LineWeightCodes(3)
        ComponentUsage(3, LineWeightCodes(3)) = 1
        DxWeight = Int(CDbl(LineWeightStrings(LineWeightIndex)) * 100 + 0.5)
        Call GOSUBLINEOUTKEI()


    End Sub

    '7/25
    Private Sub GOSUBTXTUND()


        ' With TATE = 0 the centreline is offset by (SINKAI, COSKAI)*TextHeight/2; with TATE = 1
        ' by (COSKAI, -SINKAI)*TextHeight/2; other values leave the endpoints as they were.
        ' TextHeight here is the scaled value from GOSUBTEXTOUT.
        If TATE = 0 Then

            StartX2 = CenterX + TextHeight / 2 * SINKAI
            StartY2 = CenterY + TextHeight / 2 * COSKAI
            EndX = TextEndX + TextHeight / 2 * SINKAI
            EndY = TextEndY + TextHeight / 2 * COSKAI

        End If
        If TATE = 1 Then
            StartX2 = CenterX + TextHeight / 2 * COSKAI
            StartY2 = CenterY - TextHeight / 2 * SINKAI
            EndX = TextEndX + TextHeight / 2 * COSKAI
            EndY = TextEndY - TextHeight / 2 * SINKAI

        End If

        LineWriteMode = 1
        LineWeightIndex = LineWeightCodes(3)
        ComponentUsage(3, LineWeightCodes(3)) = 1
        DxWeight = Int(CDbl(LineWeightStrings(LineWeightIndex)) * 100 + 0.5)
        Call GOSUBLINEOUTKEI()

    End Sub

    Private Sub GOSUBFURIOUT()

        '段間隔２６０％詳細図対応11/04/03

        CellOffsetX = CellOffsetX * TextHeight / TLEN
        DYCL = DYCL * TextHeight / TLEN

        CurrentFont = FURIFONT
        ColourCount = FURICOL
        TEXITA = FURIITA
        TEXFUTO = FURIFUTO

        If TATE = 0 Then
            ' Ruby height is FURITH times the aspect ratio, then snapped to SEIDOM like the main
            ' text.
            TextHeight = FURITH * HorizontalRatio2
            '段間隔２６０％詳細図対応11/04/03

            CharWidth = TextHeight * FitFactor * HorizontalRatio2
        Else
            TextHeight = FURITH * VerticalRatio2
            '段間隔２６０％詳細図対応11/04/03

            CharWidth = TextHeight * FitFactor * VerticalRatio2
        End If
        If SEIDOM > 0 Then
            TextHeight = Int(TextHeight / SEIDOM + 0.5) * SEIDOM
            '段間隔２６０％詳細図対応11/04/03
            CharWidth = Int(CharWidth / SEIDOM + 0.5) * SEIDOM
        End If

        ' Each ruby character is laid out as a centred single-character string.
        STLEN = TextHeight * FitFactor
        SavedAlignX = 1
        SavedAlignY = 1
        PlacementRow = 1
        PlacementColumn = 2

        If TATE = 0 Then
            '01/11/05
            _arcCenterX = -(MAINTH + FURITH) / 2 * SINKAI
            '01/11/05
            ARCY = -(MAINTH + FURITH) / 2 * COSKAI
        Else
            _arcCenterX = (MAINTH + FURITH) / 2 * COSKAI
            ARCY = -(MAINTH + FURITH) / 2 * SINKAI
            TextWidth = TextHeight
            ' Vertical ruby uses square cells and keeps only the sign of DYCL.
            DYCL = Math.Sign(DYCL) * TextHeight
        End If
        ' Only characters appended to FURIALL since the last output (past FURIGYOUM1) are written;
        ' updating FURIGYOUM1 lets the next call continue from there.
        For FURIMC = FURIGYOUM1 + 1 To Len(FURIALL)
            SDTEX = Mid(FURIALL, FURIMC, 1)
            If TATE = 0 Then
                Call PlaceFuriganaHorizontal()
            Else
                Call GOSUBFURIV()
            End If
            FURIGYOUM1 = FURIMC
        Next FURIMC


    End Sub

    ''' <summary>
    ''' SXF output uses FURIXY rows 0 and 1 and DXF output uses rows 2 and 3, both shifted by the
    ''' ruby offset.
    ''' </summary>
    Private Sub PlaceFuriganaHorizontal()


        If SxfOutputEnabled = 1 Then

            StartX = FURIXY(0, FURIMC) + _arcCenterX
            StartY = FURIXY(1, FURIMC) + ARCY
            Call GOSUBSXTEXT()
        End If
        If DxfOutputEnabled = 1 Then

            DxEndX = FURIXY(2, FURIMC) + _arcCenterX
            DxEndY = FURIXY(3, FURIMC) + ARCY
            ' The DXF start is set back from the end by FURITH*0.71 along 45 degrees minus the
            ' rotation; at rotation 0 each component is about 0.502*FURITH, to the left and above.
            DxStartX = DxEndX - FURITH * 0.71 * Math.Sin((45 - RotationAngle) * 3.141592653589793 / 180)
            DxStartY = DxEndY + FURITH * 0.71 * Math.Cos((45 - RotationAngle) * 3.141592653589793 / 180)
            Call GOSUBDXTEXT()
        End If


    End Sub

    Private Sub GOSUBFURIV()


        If SxfOutputEnabled = 1 Then

            StartX = FURIXY(0, FURIMC) + _arcCenterX
            StartY = FURIXY(1, FURIMC) + ARCY
            Call GOSUBSXTEXT()
        End If
        If DxfOutputEnabled = 1 Then

            DxEndX = FURIXY(2, FURIMC) + _arcCenterX
            DxEndY = FURIXY(3, FURIMC) + ARCY
            ' The vertical variant uses the cosine for x and subtracts the sine, so at rotation 0
            ' the start lies left and below.
            DxStartX = DxEndX - FURITH * 0.71 * Math.Cos((45 - RotationAngle) * 3.141592653589793 / 180)
            DxStartY = DxEndY - FURITH * 0.71 * Math.Sin((45 - RotationAngle) * 3.141592653589793 / 180)
            Call GOSUBDXTEXT()
        End If


    End Sub

    Private Sub GOSUBFURIXY()


        ' With no ruby entries, FURIXY and FURIALL are left untouched.
        If FURINN = 0 Then
            Exit Sub
        End If
        FURIMT = 0
        ' FURIMT counts the characters in TBUN(1) to TBUN(TextGroupCount - 1), which gives the
        ' current text's offset in the whole string.
        For CurrentIndex = 1 To TextGroupCount - 1
            FURIMT = FURIMT + Len(TBUN(CurrentIndex))
        Next CurrentIndex
        For FURIMC = 1 To FURINN
            ' An entry is used only if its start index falls in (FURIMT, FURIMT +
            ' Len(TextContent)]; e.g. FURIMT 10 and length 4 accept 11 to 14.
            If FURIMT < FURINO(0, FURIMC) And FURINO(0, FURIMC) <= FURIMT + Len(TextContent) Then
                Call GOSUBFURIXYS()
            End If
        Next FURIMC


    End Sub

    Private Sub GOSUBFURIXYS()

        TPICH1 = MPICH
        TPICH2 = MPICH

        FURIYOUTW = MAINTH

        ' Stretched layout derives the pitch from the real length, e.g. TLEN 60, MAINTH 5 and
        ' LengthFactorA 4 give (60 - 20)/3/5 + 1, about 3.67.
        If SavedAlignX = 3 And TATE = 0 Or SavedAlignY = 3 And TATE = 1 Then
            If LengthFactorA > 1 Then
                TPICH1 = (TLEN - MAINTH * LengthFactorA) / (LengthFactorA - 1) / MAINTH + 1
            Else
                TPICH1 = TLEN / MAINTH
            End If
            FURIYOUTW = TLEN / LengthFactorA / MPICH
        End If

        ITAHOSEI = 0
        ' Italic horizontal main text shifts the ruby centre by a quarter of a pitch.
        If MAINITA > 0 And TATE = 0 Then ITAHOSEI = 0.25

        FURIST = 0
        ' FURIST adds the advances (0.5 or 1) of the line's characters in TEXA before the ruby's
        ' base, skipping line feeds (code 10).
        For CurrentIndex = FURIMT + 1 To FURINO(0, FURIMC) - 1
            CharCode = Asc(Mid(TEXA, CurrentIndex, 1))
            If Not (CharCode = 10) Then
                If 0 < CharCode And CharCode < &H100 Then
                    CharAdvance = 0.5
                Else
                    CharAdvance = 1
                End If
                FURIST = FURIST + CharAdvance
            End If
        Next CurrentIndex
        FURIL1 = FURINO(1, FURIMC) - FURINO(0, FURIMC)
        ' The base centre in character units is computed before a zero-length base gets its
        ' fallback span of (1 - FURITH/MAINTH)/pitch.
        FURICENT1 = FURIST + 0.5 / TPICH1 + FURIL1 / 2 + ITAHOSEI / TPICH1
        If FURIL1 = 0 Then
            FURIL1 = (1 - FURITH / MAINTH) / TPICH1
        End If
        FURIL2 = FURINO(1, FURIMC) - FURINO(0, FURIMC)
        FURICENT2 = FURIST + 0.5 / TPICH2 + FURIL2 / 2
        If FURIL2 = 0 Then
            FURIL2 = (1 - FURITH / MAINTH) / TPICH2
        End If
        FURICENT2 = FURICENT2 + ITAHOSEI / TPICH2

        InnerIndex = Len(FURIS(FURIMC))
        ' SpacingFactor turns character units into fractions of the centreline, with the pitch
        ' correction only when LengthFactorA is 2 or more.
        If LengthFactorA < 2 Then
            SpacingFactor1 = LengthFactorA
            SpacingFactor2 = LengthFactorA
        Else
            SpacingFactor1 = LengthFactorA - (TPICH1 - 1) / TPICH1
            SpacingFactor2 = LengthFactorA - (TPICH2 - 1) / TPICH2
        End If
        If InnerIndex > 1 Then
            ' The ruby pitch is roughly span/(n - 1), but never less than the ruby height
            ' expressed in the same units.
            FURIP1 = FURIL1 / (InnerIndex - 0.9999)
            If FURIP1 < FURITH * FitFactor / (TLEN / SpacingFactor1) Then
                FURIP1 = FURITH * FitFactor / (TLEN / SpacingFactor1)
            End If
            FURIP2 = FURIL2 / (InnerIndex - 0.9999)
            If FURIP2 < FURITH * FitFactor / (TLEN / SpacingFactor2) Then
                FURIP2 = FURITH * FitFactor / (TLEN / SpacingFactor2)
            End If
        End If
        ' The offsets run symmetric about the centre, e.g. n = 3 gives -1, 0 and +1 pitches, and n
        ' = 1 gives 0. Each point is stored at the character's index in FURIALL, which
        ' GOSUBFURIOUT loops over.
        For CurrentIndex = 1 To InnerIndex
            FURIALL = FURIALL & Mid(FURIS(FURIMC), CurrentIndex, 1)
            FURIXY(0, Len(FURIALL)) = CenterX + (TextEndX - CenterX) / SpacingFactor1 * (FURICENT1 + FURIP1 * (CurrentIndex - InnerIndex / 2 - 0.5))
            FURIXY(1, Len(FURIALL)) = CenterY + (TextEndY - CenterY) / SpacingFactor1 * (FURICENT1 + FURIP1 * (CurrentIndex - InnerIndex / 2 - 0.5))
            FURIXY(2, Len(FURIALL)) = CenterX + (TextEndX - CenterX) / SpacingFactor2 * (FURICENT2 + FURIP2 * (CurrentIndex - InnerIndex / 2 - 0.5))
            FURIXY(3, Len(FURIALL)) = CenterY + (TextEndY - CenterY) / SpacingFactor2 * (FURICENT2 + FURIP2 * (CurrentIndex - InnerIndex / 2 - 0.5))


            CharAdvance = FURIXY(3, Len(FURIALL))
        Next CurrentIndex

    End Sub

    ''' <summary>
    ''' Measures the text at MAINTH, then either stretches TLEN to fill the box or, when TXTFIT is
    ''' set, shrinks it to fit.
    ''' </summary>
    Private Sub GOSUBTEXC()

        TextHeight = MAINTH
        Call GOSUBTEXTLEN()

        FitFactor = 1


        ' TLENA keeps the natural length before any stretching or fitting.
        TLENA = TLEN


        If AlignX = 3 And TATE = 0 Then

            ' The available length is the box size minus both offsets and an indent at each end;
            ' TLEN only grows to it.
            CharAdvance = BoxRight - BoxLeft - XOffset * 2 - TEXIND * INDPOINT * 25.4 / 72 * 2
            '段落点（終）2002/10/2

            If TLEN < CharAdvance Then
                TLEN = CharAdvance
            End If
        ElseIf AlignY = 3 And TATE = 1 Then

            CharAdvance = BoxTop - BoxBottom - YOffset * 2 - TEXIND * INDPOINT * 25.4 / 72 * 2
            '段落点（終）2002/10/2

            If TLEN < CharAdvance Then
                TLEN = CharAdvance
            End If

        ElseIf TXTFIT = 0 Then
            FitFactor = 1
        Else


            If TATE = 0 Then
                ' Fitting subtracts one indent; e.g. TLEN 50 in 40 available gives FitFactor 0.8,
                ' scales TextWidth and sets TLEN to 40.
                CharAdvance = BoxRight - BoxLeft - XOffset * 2 - TEXIND * INDPOINT * 25.4 / 72
                '段落点（終）2002/10/2

            Else
                CharAdvance = BoxTop - BoxBottom - YOffset * 2 - TEXIND * INDPOINT * 25.4 / 72
                '段落点（終）2002/10/2

            End If
            If TLEN > CharAdvance Then

                FitFactor = CharAdvance / TLEN
                TextWidth = TextWidth * FitFactor
                TLEN = CharAdvance
            End If

        End If
    End Sub

    ''' <summary>
    ''' Sums per-character factors A, B and C and derives TLEN from factor A and the pitch MPICH.
    ''' </summary>
    Private Sub GOSUBTEXTLEN()

        LengthFactorA = 0
        LengthFactorB = 0
        LengthFactorC = 0
        TEXTN = 0


        For CurrentIndex = 1 To Len(TextContent)

            CurrentChar = Mid(TextContent, CurrentIndex, 1)
            CharFactorA = 1
            CharFactorB = 1
            CharFactorC = 1
            CharCode = Asc(CurrentChar)
            ' Space, digits, signs, comma and period count as half width without setting TEXTN;
            ' other single-byte characters are also half width but set TEXTN.
            If InStr(" +-1234567890,.", CurrentChar) > Int(0) Then

                CharFactorA = 0.5
                CharFactorB = 0.8
                CharFactorC = 0.5
            Else

                TEXTN = 1
                If 0 < CharCode And CharCode < &H100 Then
                    CharFactorA = 0.5
                    CharFactorB = 0.8
                    CharFactorC = 0.5
                End If
            End If
            LengthFactorA = LengthFactorA + CharFactorA
            LengthFactorB = LengthFactorB + CharFactorB
            LengthFactorC = LengthFactorC + CharFactorC
        Next CurrentIndex
        ' The pitch applies to every character but the last, e.g. two full-width characters at
        ' MPICH 1.5 give 2*1.5 - 1*0.5 = 2.5.
        LineLengthFactor = LengthFactorA * MPICH - CharFactorA * (MPICH - 1)
        TextWidth = TextHeight * 1
        TLEN = LineLengthFactor * TextWidth

        If FONTPOZX <> 1 Then Exit Sub

        ' When FONTPOZX is 1 and the text holds only digit-type characters, AlignX 4 becomes 2.
        If TEXTN = 0 And AlignX = 4 Then
            AlignX = 2
        End If


    End Sub


End Class
