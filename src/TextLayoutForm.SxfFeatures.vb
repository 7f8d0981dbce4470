' Writes the feature section of an SXF drawing file in STEP Part 21 form to file number 3, and
' formats text records for it. GOSUBSXTEXT and its helpers build each text feature as three parts:
' a prefix in LineBuffer, a layer in LayerSeq, and arguments in FeatureBuffer. Building records
' also marks in ComponentUsage which layers and colours are used. WriteFeatureList then lays out
' the colour, font and width tables and reads the temporary file three times: once for curves,
' once for fills and once for ordinary records. It maps raw layer numbers to compacted ones, then
' closes the file with the sheet, the layers and the Part 21 terminator.
Partial Friend Class TextLayoutForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every feature goes out through WriteFeatureLine, so the tables must come first: later
    ''' features refer to their record ids.
    ''' </summary>
    Private Sub WriteFeatureList()

        ' Marks layers 10 and 11 (through LAYX) as used, so the TEIGICUT filter still keeps them.
        ' The fill features below refer to LAYCUT(10) and LAYCUT(11).
        ComponentUsage(0, LAYX(10)) = 1 '2003.12.12
        ComponentUsage(0, LAYX(11)) = 1 '2004.1.20

        ' Numbers the kept layers 1, 2, 3 in order. With TEIGICUT = 0 every layer is kept;
        ' otherwise only used ones are. For example, if only layers 2 and 5 are used, LAYCUT(2)=1
        ' and LAYCUT(5)=2. The layer_feature loop at the end uses the same test, so the n-th layer
        ' written has number n.
        InnerIndex = 0
        For CurrentIndex = 1 To LayerCount
            If TEIGICUT = 0 Or ComponentUsage(0, CurrentIndex) > 0 Then
                InnerIndex = InnerIndex + 1
                LAYCUT(CurrentIndex) = InnerIndex
            End If
        Next CurrentIndex

        Call WriteStepHeader(RDIR, WORKFILE, SHNAME, HOUZIN)

        ' If no predefined colour 1 to 16 is marked, colour 1 is forced, so the table is never
        ' empty. The font and width checks below do the same.
        For CurrentIndex = 1 To 16 '2003.6.12
            If ComponentUsage(1, CurrentIndex) > 0 Then Exit For
        Next CurrentIndex
        If CurrentIndex > 16 Then ComponentUsage(1, 1) = 1

        For CurrentIndex = 1 To 12 '2003.6.12
            If ComponentUsage(2, CurrentIndex) > 0 Then Exit For
        Next CurrentIndex
        If CurrentIndex > 12 Then ComponentUsage(2, 1) = 1

        For CurrentIndex = 1 To 09 '2004.1.19
            If ComponentUsage(3, CurrentIndex) > 0 Then Exit For '2004.1.19
        Next CurrentIndex '2004.1.19
        If CurrentIndex > 9 Then ComponentUsage(3, 1) = 1

        ' Width entries 1 and 2 are always written, even when the check above found another width
        ' in use.
        ComponentUsage(3, 1) = 1 '2005.1.30
        ComponentUsage(3, 2) = 1 '2005.1.30

        For CurrentIndex = 1 To 16 '2003.6.12
            If TEIGICUT = 0 Or ComponentUsage(1, CurrentIndex) > 0 Then '2003.6.12
                GMAIN = "pre_defined_colour_feature(\'" & ColourNames(CurrentIndex) & "\')"
                Call WriteFeatureLine()
            End If '2003.6.12
        Next CurrentIndex

        ' Colours from 17 to YTEIGICOLN are written as RGB triples from YTEIG3 with no usage
        ' filter. The trailing comma of the last component becomes the closing parenthesis.
        For CurrentIndex = 17 To YTEIGICOLN
            FeatureBuffer = "user_defined_colour_feature("
            ScratchShort = YTEIG3(0, CurrentIndex)
            FeatureBuffer = FeatureBuffer & FormatQuotedInteger(ScratchShort) & ","
            ScratchShort = YTEIG3(1, CurrentIndex)
            FeatureBuffer = FeatureBuffer & FormatQuotedInteger(ScratchShort) & ","
            ScratchShort = YTEIG3(2, CurrentIndex)
            FeatureBuffer = FeatureBuffer & FormatQuotedInteger(ScratchShort) & ","
            Mid(FeatureBuffer, Len(FeatureBuffer), 1) = ")"
            GMAIN = FeatureBuffer
            Call WriteFeatureLine()
        Next CurrentIndex

        For CurrentIndex = 1 To 12
            If TEIGICUT = 0 Or ComponentUsage(2, CurrentIndex) > 0 Then
                GMAIN = "pre_defined_font_feature(\'" & StyleNames(CurrentIndex) & "\')"
                Call WriteFeatureLine()
            End If
        Next CurrentIndex

        For CurrentIndex = 1 To 09 '2004.1.19
            If TEIGICUT = 0 Or ComponentUsage(3, CurrentIndex) > 0 Then '2003.6.12 '2004.1.19
                GMAIN = "width_feature('" & LineWeightStrings(CurrentIndex) & "')"
                Call WriteFeatureLine()
            End If
        Next CurrentIndex

        For CurrentIndex = 1 To FontCount
            GMAIN = "text_font_feature(\'" & FontNames(CurrentIndex) & "\')"
            Call WriteFeatureLine()
        Next CurrentIndex

        ' First pass over the temporary file: only NURI (fill) records are used. Each one has a
        ' flag, a colour or sign value, a kind, a prefix line, a layer and an argument line, read
        ' in that order.
        FileOpen(1, RDIR & SxfTempPath, OpenMode.Input)
        HatchCount = 0 '2008.9.17
        Do Until EOF(1)
            LineBuffer = LineInput(1)
            If LineBuffer = "NURI" Then
                Input(1, ONURI)
                Input(1, NURILC)
                Input(1, CurrentChar)
                LineBuffer = LineInput(1)
                Input(1, LayerSeq) '2003.3.7
                FeatureBuffer = LineInput(1)
                ' Overwrites characters 3 to 11 of the argument line and writes layer '0'. The
                ' boundary curve of a fill is written with zero values in those fields, not the
                ' record's own.
                Mid(FeatureBuffer, 3, 9) = "0','0','0"
                GMAIN = LineBuffer & FormatQuotedInteger(0) & FeatureBuffer
                Call WriteFeatureLine()
                ' Only a positive NURILC counts as a hatch here. The second pass recounts
                ' everything.
                If NURILC > 0 Then HatchCount = HatchCount + 1 '2008.9.17
                ' Ordinary fills use the absolute NURILC as the curve colour. POLYPOLY uses the
                ' current ColourCount, raised to at least 1, plus the current line mode and
                ' weight.
                If CurrentChar <> "POLYPOLY" Then '2001.10.17
                    GMAIN = "composite_curve_org_feature(" & FormatQuotedInteger(Math.Abs(NURILC)) & ",'1','1','0')"
                    Call WriteFeatureLine()
                Else
                    FeatureBuffer = "composite_curve_org_feature("
                    ScratchShort = ColourCount
                    If ScratchShort < 1 Then ScratchShort = 1
                    ComponentUsage(1, ScratchShort) = 1
                    FeatureBuffer = FeatureBuffer & FormatQuotedInteger(ScratchShort) & ","
                    Call AppendWeightArgs()
                    GMAIN = FeatureBuffer & "'1')"
                    Call WriteFeatureLine()
                End If
            End If
        Loop


        FileClose(1)

        ' Second pass: NURI records form groups, and each group ends at a record with positive
        ' NURILC. NAKANUKI counts the records in the group after the first one. For example, three
        ' records where only the third is positive give HatchCount=3 and NAKANUKI=2. The feature
        ' then names 1 as the outer boundary and the two inner ones as SEITXT(2),SEITXT(3).
        FileOpen(1, RDIR & SxfTempPath, OpenMode.Input)
        HatchCount = 0 : NAKANUKI = -1
        Do Until EOF(1)
            LineBuffer = LineInput(1)
            If LineBuffer = "NURI" Then
                HatchCount = HatchCount + 1
                Input(1, ONURI)
                Input(1, NURILC)
                Input(1, CurrentChar)
                LineBuffer = LineInput(1)
                Input(1, LayerSeq) '2003.3.7
                FeatureBuffer = LineInput(1)
                NAKANUKI = NAKANUKI + 1
                If NURILC > 0 Then
                    GMAIN = FormatQuotedInteger(HatchCount - NAKANUKI) & "," & FormatQuotedInteger(NAKANUKI) & ",'("
                    For CurrentIndex = 1 To NAKANUKI
                        GMAIN = GMAIN & SEITXT(HatchCount - NAKANUKI + CurrentIndex)
                        If CurrentIndex < NAKANUKI Then GMAIN = GMAIN & ","
                    Next CurrentIndex
                    GMAIN = GMAIN & ")')"
                    ' The fill kind picks the prefix. With ONURI=1 it is a hatch on LAYCUT(11)
                    ' with a pitch of 1.5 times Scale. Otherwise NURISW picks either a hatch on
                    ' LAYCUT(10) with a pitch of Scale/2, or a solid colour fill in colour NURILC.
                    If ONURI = 1 Then
                        GMAIN = "fill_area_style_hatching_feature(" & FormatQuotedInteger(LAYCUT(11)) & ",'1','(" & SEITXT(NURILC) & ",1,2,0.000000,0.000000," & FormatReal(Scale * 1.5) & ",45.0000000000000)'," & GMAIN '.5.5
                    End If
                    If NURISW = 2 And ONURI = 0 Then GMAIN = "fill_area_style_hatching_feature(" & FormatQuotedInteger(LAYCUT(10)) & ",'1','(" & SEITXT(NURILC) & ",1,2,0.000000,0.000000," & FormatReal(Scale / 2) & ",45.0000000000000)'," & GMAIN '.5.5
                    If NURISW = 1 And ONURI = 0 Then GMAIN = "fill_area_style_colour_feature(" & FormatQuotedInteger(LAYCUT(10)) & "," & FormatQuotedInteger(NURILC) & "," & GMAIN
                    ' Resets to -1 so that the next record, once incremented, starts a new group
                    ' with zero inner boundaries.
                    NAKANUKI = -1
                    Call WriteFeatureLine()
                End If
            End If
        Loop

        FileClose(1)

        ' Third pass writes every non-NURI record and turns its raw layer number into the
        ' compacted LAYCUT number. It can only run now, after all usage marks are known. NURI
        ' records are still read to the end so the file stays aligned.
        FileOpen(1, RDIR & SxfTempPath, OpenMode.Input)
        HatchCount = 0

        Do Until EOF(1)
            LineBuffer = LineInput(1)
            If LineBuffer = "NURI" Then
                Input(1, ONURI)
                Input(1, NURILC)
                Input(1, CurrentLine)
                LineBuffer = LineInput(1)
                Input(1, LayerSeq) '2003.3.7
                FeatureBuffer = LineInput(1)
            Else
                Input(1, LayerSeq) '2003.3.7
                FeatureBuffer = LineInput(1)
                GMAIN = LineBuffer & FormatQuotedInteger(LAYCUT(LayerSeq)) & FeatureBuffer
                Call WriteFeatureLine()
            End If
        Loop
        FileClose(1)

        FileOpen(1, RDIR & SxfTempPath, OpenMode.Input)

        ' At scale 1 no sub-figure is needed. Otherwise the drawing is placed as a named
        ' sub-figure scaled by 1/Scale; for example, Scale=2 gives 0.5 on both axes.
        If Scale = 1 Then GoTo SXFHE220
        GMAIN = "sfig_org_feature(\'" & WORKFILE & SHNAME & "_部分図\','1')"
        Call WriteFeatureLine()
        GMAIN = "sfig_locate_feature('0',\'" & WORKFILE & SHNAME & "_部分図\','0.000000','0.000000','0.000000','" '.5.5
        CurrentLine = FormatReal(1 / Scale)
        GMAIN = GMAIN & CurrentLine & "','" & CurrentLine & "')"
        Call WriteFeatureLine()
SXFHE220:
        ' The sheet feature takes the paper code YOUSHI and the sheet size XWIDE by YWIDE.
        CurrentLine = FormatQuotedInteger(YOUSHI)
        GMAIN = "drawing_sheet_feature(\'\'," & CurrentLine & ",'1'," '2012.7.16
        GMAIN = GMAIN & FormatQuotedInteger(XWIDE)
        GMAIN = GMAIN & "," & FormatQuotedInteger(YWIDE) & ")"

        Call WriteFeatureLine()
        For CurrentIndex = 1 To LayerCount
            If TEIGICUT = 0 Or ComponentUsage(0, CurrentIndex) > 0 Then

                GMAIN = "layer_feature(\'" & LayerNames(LAYX(CurrentIndex)) & "\','1')"
                Call WriteFeatureLine()
            End If


        Next CurrentIndex
        ' Ends the data section and the Part 21 exchange file. File 1 was reopened above and is
        ' only closed here.
        PrintLine(3, "ENDSEC;")
        PrintLine(3, "END-ISO-10303-21;")


        FileClose(3) : FileClose(1)


    End Sub
    ''' <summary>
    ''' Each feature is written as its own SXF comment block in the form #id = text. Ids go up by 10
    ''' per call, so ids depend on the order of calls.
    ''' </summary>
    Private Sub WriteFeatureLine()

        PrintLine(3)
        PrintLine(3, "/*SXF")

        SxfRecordId = SxfRecordId + 10
        CurrentLine = Str(SxfRecordId)
        ' Str puts a leading space before a non-negative number, and that space becomes the hash
        ' sign; for example, 30 gives " 30" and then "#30".
        Mid(CurrentLine, 1, 1) = "#"
        PrintLine(3, CurrentLine & " = " & GMAIN)
        PrintLine(3, "SXF*/")


    End Sub

    ' 「文字列」レコードの処理('95.04.24)
    Private Sub GOSUBSXTEXT()
        '文字フォント名の索引

        OUTLY = TATE + TEXFUTO * 2 + 1 + FigureFlag * 14 '2004.10.19 垂 * 2 を付加 '2012.7.16 MOVE
        LineWriteMode = 0 '2012.7.16
        LineBuffer = "text_string_feature("

        Call BuildLayerSelection() '2012.7.16 MOVE


        ' A leading "@" is removed before the font lookup. An unknown font falls back to font 1.
        CurrentLine = CurrentFont
        If Mid(CurrentLine, 1, 1) = "@" Then CurrentLine = Mid(CurrentLine, 2, Len(CurrentLine) - 1)
        For CurrentIndex = 1 To FontCount
            If FontNames(CurrentIndex) = CurrentLine Then Exit For
        Next CurrentIndex
        If CurrentIndex > FontCount Then CurrentIndex = 1
        ScratchShort = CurrentIndex
        FeatureBuffer = FeatureBuffer & FormatQuotedInteger(ScratchShort) & ","

        FeatureBuffer = FeatureBuffer & "\'" & SDTEX & "\',"
        ' Horizontal text jumps past this block to SXTE110 only when TATE is non-zero.
        If TATE <> 0 Then GoTo SXTE110
        If SavedAlignX = 3 Then
            If Len(SDTEX) > 1 Then
                ' Y is flipped against the sheet height; for example, YWIDE=297, OriginY=10 and
                ' StartY=50 give 237 before scaling.
                DrawX = StartX : FeatureBuffer = FeatureBuffer & "'" & FormatReal((OriginX + DrawX) * Scale) & "'," : DrawY = StartY : FeatureBuffer = FeatureBuffer & "'" & FormatReal((YWIDE - OriginY - DrawY) * Scale) & "',"
                RunLength = TextHeight : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
                RunLength = STLEN : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
                ' Spacing is the extra run length spread over the gaps between characters. For
                ' example, STLEN=50, TextWidth=4, SegmentAdvance=10 and an 11-character text give
                ' (50-40)/10 = 1.
                RunLength = (STLEN - TextWidth * SegmentAdvance) / (Len(SDTEX) - 1)
                If RunLength < 0 Then RunLength = 0
            End If
            If Len(SDTEX) = 1 Then
                DrawX = StartX : FeatureBuffer = FeatureBuffer & "'" & FormatReal((OriginX + DrawX) * Scale) & "',"
                DrawY = StartY : FeatureBuffer = FeatureBuffer & "'" & FormatReal((YWIDE - OriginY - DrawY) * Scale) & "',"
                RunLength = TextHeight : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
                RunLength = CharWidth : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
                RunLength = 0
            End If

        End If
        If SavedAlignX <> 3 Then
            DrawX = StartX : FeatureBuffer = FeatureBuffer & "'" & FormatReal((OriginX + DrawX) * Scale) & "',"
            DrawY = StartY : FeatureBuffer = FeatureBuffer & "'" & FormatReal((YWIDE - OriginY - DrawY) * Scale) & "',"
            RunLength = TextHeight : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
            RunLength = STLEN : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"

            If Len(SDTEX) > 1 Then
                ' Mixed-width text divides by SegmentAdvance minus SegmentCharFactor instead of
                ' the gap count. Negative or single-character spacing becomes 0.
                If HANKAKU = 0 And ZENHAN = 1 Then RunLength = (STLEN - TextWidth * SegmentAdvance) / (SegmentAdvance - SegmentCharFactor)
                If HANKAKU <> 0 Or ZENHAN = 0 Then RunLength = (STLEN - TextWidth * SegmentAdvance) / (Len(SDTEX) - 1)
            End If

            If Len(SDTEX) = 1 Or RunLength < 0 Then RunLength = 0

        End If
        FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
        ' Adding 360 before Mod maps negative angles into 0 to 360; for example, -90 becomes 270.
        Angle = (RotationAngle + 360) Mod 360
        FeatureBuffer = FeatureBuffer & "'" & FormatReal(Angle) & "',"
        ' Each slant step is 15 degrees. Vertical text uses the opposite sign.
        Angle = TEXITA * 15
        FeatureBuffer = FeatureBuffer & "'" & FormatReal(Angle) & "',"
        ' Mod binds before the addition, so X=3 acts like 0. The code runs from 1 to 9; for
        ' example, Y=1 and X=1 give 7-3+1 = 5.
        ScratchShort = 7 - (SavedAlignY Mod 3) * 3 + SavedAlignX Mod 3
        FeatureBuffer = FeatureBuffer & FormatQuotedInteger(ScratchShort) & ","
        ScratchShort = TATE + 1
        FeatureBuffer = FeatureBuffer & FormatQuotedInteger(ScratchShort) & ")"
        Call WriteSxfRecord() '2012.7.16 MOVE
        Exit Sub
SXTE110:
        ' Vertical text swaps the size fields: the run length comes first, then the height.
        If SavedAlignY = 3 Then
            If Len(SDTEX) > 1 Then
                DrawX = StartX : FeatureBuffer = FeatureBuffer & "'" & FormatReal((OriginX + DrawX) * Scale) & "',"
                DrawY = StartY : FeatureBuffer = FeatureBuffer & "'" & FormatReal((YWIDE - OriginY - DrawY) * Scale) & "',"
                RunLength = STLEN : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
                RunLength = TextHeight : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
                RunLength = (STLEN - CharWidth * Len(SDTEX)) / (Len(SDTEX) - 1)
                If RunLength < 0 Then RunLength = 0
            End If
            If Len(SDTEX) = 1 Then
                ' A single vertical character is moved along the text direction by half of (STLEN
                ' - TextHeight), which centres it in the run.
                DrawX = StartX + (STLEN - TextHeight) * SINKAI / 2 : FeatureBuffer = FeatureBuffer & "'" & FormatReal((OriginX + DrawX) * Scale) & "',"
                DrawY = StartY + (STLEN - TextHeight) * COSKAI / 2 : FeatureBuffer = FeatureBuffer & "'" & FormatReal((YWIDE - OriginY - DrawY) * Scale) & "',"
                RunLength = TextHeight : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
                RunLength = TextHeight : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
                RunLength = 0
            End If
        End If
        If SavedAlignY <> 3 Then
            DrawX = StartX : FeatureBuffer = FeatureBuffer & "'" & FormatReal((OriginX + DrawX) * Scale) & "',"
            DrawY = StartY : FeatureBuffer = FeatureBuffer & "'" & FormatReal((YWIDE - OriginY - DrawY) * Scale) & "',"
            RunLength = STLEN : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
            RunLength = TextHeight : FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
            If Len(SDTEX) > 1 Then
                ' Vertical spacing takes the used length as TextHeight times FitFactor times
                ' SegmentAdvance.
                RunLength = (STLEN - TextHeight * FitFactor * SegmentAdvance) / (Len(SDTEX) - 1)
                If RunLength < 0 Then RunLength = 0
            End If
            If Len(SDTEX) = 1 Or RunLength < 0 Then RunLength = 0
        End If
        FeatureBuffer = FeatureBuffer & "'" & FormatReal(RunLength * Scale) & "',"
        Angle = (RotationAngle + 360) Mod 360
        FeatureBuffer = FeatureBuffer & "'" & FormatReal(Angle) & "',"
        Angle = TEXITA * -15
        FeatureBuffer = FeatureBuffer & "'" & FormatReal(Angle) & "',"
        ScratchShort = 7 - (SavedAlignY Mod 3) * 3 + SavedAlignX Mod 3
        FeatureBuffer = FeatureBuffer & FormatQuotedInteger(ScratchShort) & ","
        ScratchShort = TATE + 1
        FeatureBuffer = FeatureBuffer & FormatQuotedInteger(ScratchShort) & ")"
        Call WriteSxfRecord() '2012.7.16 MOVE


    End Sub

    ''' <summary>
    ''' Sets LayerSeq and starts FeatureBuffer with the colour field, and marks both as used for
    ''' WriteFeatureList.
    ''' </summary>
    Private Sub BuildLayerSelection()
        'レイヤ

        ScratchShort = LAYX(OUTLY) 'レイヤ番号
        ' The layer is clamped to the range 1 to LayerCount, so a bad slot still lands on a real
        ' layer.
        If ScratchShort <= 0 Then ScratchShort = 1 _
        Else If ScratchShort > LayerCount Then ScratchShort = LayerCount
        ComponentUsage(0, ScratchShort) = 1
        LayerSeq = ScratchShort 'レイヤ番号
        '色番号
        ScratchShort = ColourCount
        If ScratchShort <= 0 Then ScratchShort = 1
        ' Only colours 1 to 16 are marked. User colours from 17 up are always written.
        If ScratchShort < 17 Then ComponentUsage(1, ScratchShort) = 1
        FeatureBuffer = "," & FormatQuotedInteger(ScratchShort) & ","
    End Sub
    Private Sub AppendWeightArgs()
        ' Appends the line mode and the weight index, each quoted and followed by a comma. The
        ' caller closes the argument list.
        FeatureBuffer = FeatureBuffer & FormatQuotedInteger(LineWriteMode) & "," & FormatQuotedInteger(LineWeightIndex) & ","
    End Sub

End Class
