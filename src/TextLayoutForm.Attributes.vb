' Turns the current shape's style, weight and colour values into index tables for DXF output, and
' writes TEXT entities one group code at a time. ApplyShapeLineFlags and ApplyLineFlags pick a
' line-type index from StyleType and mark it in ComponentUsage. Both then call MapColorToIndex,
' which resolves _colorValue to a colour number and appends new entries to YTEIG3 when no close
' match exists. GOSUBBWCHENGI swaps colour numbers 1 and 8 according to BlackWhiteMode.
' GOSUBDXTEXT writes a TEXT entity and hands off to GOSUBDXTEXT13 for the pre-2000 layout; both
' read shared form fields such as TATE, SDTEX, PlacementRow and the Dx coordinates, which must be
' set first.
Partial Friend Class TextLayoutForm
    Inherits System.Windows.Forms.Form

    '0に設定したとき スコープ BAS ｸﾞﾛｰﾊﾞﾙ

    '-----------------------------------DXWEI------
    'ACADの線太さの単位はｍｍの1/100  CADMIの単位は１ｍｍの1/4000

    Private Sub ApplyShapeLineFlags() '属性決定
        ' Each If below is independent, so LineWriteMode starts at 1 and changes only for a listed
        ' StyleType; unlisted values keep line type 1, and -2 selects 0.
        LineWriteMode = 1
        If StyleType = 1 Then
            LineWriteMode = 1
        End If
        If StyleType = 10 Then
            LineWriteMode = 7
        End If
        If StyleType = 11 Then
            LineWriteMode = 7
        End If
        If StyleType = 4 Then
            LineWriteMode = 2
        End If
        If StyleType = 5 Then
            LineWriteMode = 8
        End If
        If StyleType = 7 Then
            LineWriteMode = 3
        End If
        If StyleType = 8 Then
            LineWriteMode = 4
        End If
        If StyleType = 9 Then
            LineWriteMode = 5
        End If
        If StyleType = -2 Then
            LineWriteMode = 0
        End If
        ' Setting an entry to 1 records that this index occurs; row 2 holds line types, row 3 the
        ' weight buckets and row 0 the OUTLY values set below.
        ComponentUsage(2, LineWriteMode) = 1
        '----------------色
        MapColorToIndex()
        ' Weight is divided by 4, converted with 25.4/72 (points to millimetres), scaled by 100
        ' and rounded half up by adding 0.5 before Int; e.g. Weight 8 gives 2*25.4/72*100 = 70.56,
        ' so DxWeight is 71.
        DxWeight = Int(Weight / 4 * 25.4 / 72 * 100 + 0.5)
        ' The cascading limits 0, 1, 2, 3, 5, 7, 10, 14 and 21 leave the highest bucket whose
        ' limit Weight exceeds; e.g. Weight 6 passes >5 but not >7, giving 5, while Weight 0 or
        ' below stays 0.
        LineWeightIndex = 0
        If Weight > 0 Then
            LineWeightIndex = 1
        End If
        If Weight > 1 Then
            LineWeightIndex = 2
        End If
        If Weight > 2 Then
            LineWeightIndex = 3
        End If
        If Weight > 3 Then
            LineWeightIndex = 4
        End If
        If Weight > 5 Then
            LineWeightIndex = 5
        End If
        If Weight > 7 Then
            LineWeightIndex = 6
        End If
        If Weight > 10 Then
            LineWeightIndex = 7
        End If
        If Weight > 14 Then
            LineWeightIndex = 8
        End If
        If Weight > 21 Then
            LineWeightIndex = 9
        End If
        ComponentUsage(3, LineWeightIndex) = 1
        ' OUTLY is chosen the same way, from 10 to 14, using limits 0, 4, 8 and 12; e.g. Weight 9
        ' gives 13.
        OUTLY = 10
        If Weight > 0 Then
            OUTLY = 11
        End If
        If Weight > 4 Then
            OUTLY = 12
        End If
        If Weight > 8 Then
            OUTLY = 13
        End If
        If Weight > 12 Then
            OUTLY = 14
        End If
        ComponentUsage(0, OUTLY) = 1
    End Sub
    ''' <summary>
    ''' Unlike ApplyShapeLineFlags, this computes no DxWeight or weight bucket; it only sets the
    ''' line type and normalises Weight before colour mapping.
    ''' </summary>
    Private Sub ApplyLineFlags() '面属性決定
        LineWriteMode = 1
        If StyleType = 4 Then
            LineWriteMode = 4
        End If
        If StyleType = 5 Then
            LineWriteMode = 5
        End If
        If StyleType = 13 Then
            LineWriteMode = 4
        End If
        If StyleType = -4115 Then
            LineWriteMode = 2
        End If
        If StyleType = -4118 Then
            LineWriteMode = 7
        End If
        ' StyleType -4119 changes Weight to 5 instead of the line type, so LineWriteMode stays 1
        ' for it.
        If StyleType = -4119 Then
            Weight = 5
        End If
        ComponentUsage(2, LineWriteMode) = 1

        ' Weight equal to XLMEDIUM is replaced by 3 only after the line-type flag has been set.
        If Weight = XLMEDIUM Then
            Weight = 3
        End If
        MapColorToIndex()
    End Sub

    ''' <summary>
    ''' Fixed packed values map straight to numbers 1–16. Other values are matched exactly from
    ''' YTEIG3 entry 17 onward, then by nearest entry, and a new entry is appended when nothing is
    ''' near enough. _colorValue itself is modified in place.
    ''' </summary>
    Private Sub MapColorToIndex() 'RGBから色選別
        ' -2147483648 and 0 both count as the default colour: number 1, or 8 when BlackWhiteMode
        ' is 1.
        If _colorValue = -2147483648 Or _colorValue = 0 Then
            ColourCount = 1
            If BlackWhiteMode = 1 Then
                ColourCount = 8
            End If
            Exit Sub
        End If
        ' Values of 24 bits or more are reduced modulo 16777216, e.g. 16777471 becomes 255;
        ' negative values are then divided by -512, e.g. -1024 becomes 2.
        Do While _colorValue >= 16777216
            _colorValue = _colorValue - 16777216
        Loop
        If _colorValue < 0 Then
            _colorValue = _colorValue / -512
        End If
        If _colorValue = 255 Then
            ColourCount = 2 'ACADの番号に置き換えて入れる
            Exit Sub
        End If
        If _colorValue = 65280 Then
            ColourCount = 3
            Exit Sub
        End If
        If _colorValue = 16711680 Then
            ColourCount = 4
            Exit Sub
        End If
        If _colorValue = 65535 Then
            ColourCount = 5
            Exit Sub
        End If
        If _colorValue = 16711935 Then
            ColourCount = 6
            Exit Sub
        End If
        If _colorValue = 16776960 Then
            ColourCount = 7
            Exit Sub
        End If
        ' 16777215 becomes 8, or 1 when BlackWhiteMode is 0, the same swap GOSUBBWCHENGI applies.
        If _colorValue = 16777215 Then
            ColourCount = 8
            If BlackWhiteMode = 0 Then
                ColourCount = 1
            End If
            Exit Sub
        End If
        If _colorValue = 8388800 Then
            ColourCount = 9
            Exit Sub
        End If
        If _colorValue = 4227264 Then
            ColourCount = 10
            Exit Sub
        End If
        If _colorValue = 33023 Then
            ColourCount = 11
            Exit Sub
        End If
        If _colorValue = 8437888 Then
            ColourCount = 12
            Exit Sub
        End If
        If _colorValue = 16744448 Then
            ColourCount = 13
            Exit Sub
        End If
        If _colorValue = 16728192 Then
            ColourCount = 14
            Exit Sub
        End If
        If _colorValue = 12632256 Then
            ColourCount = 15
            Exit Sub
        End If
        If _colorValue = 8421504 Then
            ColourCount = 16
            Exit Sub
        End If
        ' Splits the value into low, middle and high bytes, e.g. 1234567 gives 135, 214 and 18.
        ' RGB3(3) holds IROBEKUTORUSUB's result for the three bytes, stored as the fourth column
        ' of each YTEIG3 entry.
        RGB3(0) = _colorValue Mod 256
        RGB3(1) = ((_colorValue - RGB3(0)) Mod 65536) \ 256
        RGB3(2) = (_colorValue - RGB3(1) * 256 - RGB3(0)) / 65536
        RGB3(3) = IROBEKUTORUSUB(RGB3(0), RGB3(1), RGB3(2))
        ' Exact matches compare only the three bytes and start at 17, past the numbers assigned by
        ' the fixed values above.
        For CurrentIndex = 17 To YTEIGICOLN ''色番号17以降を色BOX辞書に登録があるか探す
            If RGB3(0) = YTEIG3(0, CurrentIndex) And RGB3(1) = YTEIG3(1, CurrentIndex) And RGB3(2) = YTEIG3(2, CurrentIndex) Then
                ColourCount = CurrentIndex
                Exit Sub
            End If
        Next CurrentIndex '色番号17以降に存在しない場合一番近い色を探し見つからればその色番号を設定
        ' CharAdvance holds the smallest distance so far, starting from 10^13, and PreviousWidth
        ' holds each IRONOSASUB result; the strict < keeps the earliest index on ties.
        CharAdvance = 10 ^ 13
        For CurrentIndex = 1 To YTEIGICOLN
            PreviousWidth = IRONOSASUB(YTEIG3(0, CurrentIndex), YTEIG3(1, CurrentIndex), YTEIG3(2, CurrentIndex), YTEIG3(3, CurrentIndex), RGB3(0), RGB3(1), RGB3(2), RGB3(3))
            If PreviousWidth < CharAdvance Then CharAdvance = PreviousWidth : ColourCount = CurrentIndex
            ' After the first 16 entries, KARICOL keeps the nearest base colour; with
            ' ReferenceSwitch 0 the search ends there, so only numbers 1–16 are used and the table
            ' does not grow. When YTEIGICOLN is below 16, this check is never reached.
            If CurrentIndex = 16 Then
                KARICOL = ColourCount
                If ReferenceSwitch = 0 Then
                    GOSUBBWCHENGI()
                    Exit Sub
                End If
            End If
        Next
        ' The nearest match is kept when the table has more than 255 entries, or when the distance
        ' is small for the table's size: under 4 past 230 entries, under 3 past 205, under 2 past
        ' 128, under 1 at any size. E.g. distance 2.5 with 210 entries stops here; with 100
        ' entries it goes on to append.
        If YTEIGICOLN > 255 Then
            Exit Sub
        End If
        If CharAdvance < 4 And YTEIGICOLN > 230 Then
            Exit Sub
        End If
        If CharAdvance < 3 And YTEIGICOLN > 205 Then
            Exit Sub
        End If
        If CharAdvance < 2 And YTEIGICOLN > 128 Then
            Exit Sub
        End If
        If CharAdvance < 1 Then
            Exit Sub
        End If
        ' Otherwise the colour becomes entry YTEIGICOLN+1, holding all four RGB3 values, and its
        ' DXF colour code is copied from KARICOL, the nearest of the first 16.
        GOSUBBWCHENGI()
        YTEIGICOLN = YTEIGICOLN + 1
        For InnerIndex = 0 To 3
            YTEIG3(InnerIndex, YTEIGICOLN) = RGB3(InnerIndex)
        Next
        ColourCount = YTEIGICOLN
        DxfColorCodes(ColourCount) = DxfColorCodes(KARICOL)
    End Sub


    ''' <summary>
    ''' Mode 1 turns colour 1 into 8, mode 0 turns 8 into 1, and mode 2 or any other value leaves
    ''' ColourCount unchanged.
    ''' </summary>
    Private Sub GOSUBBWCHENGI() 'BW属性による色変換
        If BlackWhiteMode = 2 Then Exit Sub
        If ColourCount = 1 And BlackWhiteMode = 1 Then
            ColourCount = 8: Exit Sub
        End If
        If ColourCount = 8 And BlackWhiteMode = 0 Then
            ColourCount = 1
        End If
    End Sub
    ''' <summary>
    ''' Writes the TEXT layout used when Acad2000Flag is below 1, as DXF groups 10/20 insertion
    ''' point, 40 height, 1 string, 50 rotation, 41 width factor, 51 oblique angle, 7 style and,
    ''' when justified, 72 with the second point 11/21.
    ''' </summary>
    Private Sub GOSUBDXTEXT13() '  DXTEXT-SUB2
        ' OUTLY combines TATE and TEXFUTO, e.g. TATE 1 with TEXFUTO 1 gives 4; the colour comes
        ' from DxfColorCodes(0).
        OUTLY = TATE + TEXFUTO * 2 + 1
        LineWriteMode = 0
        _entityType = "TEXT"
        _dxfLineStyle = "CONTINUOUS"
        DxfColor = DxfColorCodes(LineWriteMode)
        WriteDxfEntityHeader()
        ' DXF 72 value 5 (Fit) is dropped for vertical text. For Right (2) the first point lies a
        ' full CellOffsetX/DYCL from the alignment point, and for Center (1) or Middle (4) half of
        ' it; e.g. DxEndX 100, CellOffsetX 20 and PlacementRow 1 give DxStartX 110.
        If TATE = 1 And PlacementRow = 5 Then PlacementRow = 0
        If PlacementRow = 2 Then DxStartX = DxEndX + CellOffsetX : DxStartY = DxEndY + DYCL
        If PlacementRow = 1 Then DxStartX = DxEndX + CellOffsetX / 2 : DxStartY = DxEndY + DYCL / 2
        If PlacementRow = 4 Then DxStartX = DxEndX + CellOffsetX / 2 : DxStartY = DxEndY + DYCL / 2
        GroupCode = 10
        DrawX = DxStartX
        WriteDxfX()
        GroupCode = 20
        DrawY = DxStartY
        WriteDxfY()
        ' Height and width factor go together. Horizontal text uses TextHeight with factor
        ' CharWidth/TextHeight*TextWidth2 (3, 4 and 1 give 0.75). Vertical text uses ScaledSpacing
        ' for Fit, or CharWidth otherwise, as the height, and TextHeight over that value as the
        ' factor.
        GroupCode = 40
        If TATE = 0 Then
            RunLength = TextHeight
        Else
            If PlacementRow = 5 Then
                RunLength = ScaledSpacing
            Else
                RunLength = CharWidth
            End If
        End If
        WriteDxfRadius()
        GroupCode = 1
        CurrentLine = SDTEX
        WriteGroupString(GroupCode, CurrentLine)
        ' Rotation is written as an integer group through ScratchShort and is left out at 0, the
        ' DXF default.
        If RotationAngle <> 0 Then
            GroupCode = 50
            ScratchShort = RotationAngle
            WriteGroupInteger(GroupCode, ScratchShort)
        End If
        GroupCode = 41
        If TATE = 0 Then
            Angle = CharWidth / TextHeight * TextWidth2
        Else
            If PlacementRow = 5 Then
                Angle = TextHeight / ScaledSpacing
            Else
                Angle = TextHeight / CharWidth
            End If
        End If
        WriteGroupReal(GroupCode, Angle)
        If TEXITA = 1 Then
            GroupCode = 51
            ScratchShort = 15
            WriteGroupInteger(GroupCode, ScratchShort)
        End If
        ' A non-empty AUTOFON(1) overrides the style search; index TATE*3+1 selects entry 1 for
        ' horizontal text and 4 for vertical.
        If AUTOFON(1) <> "" Then
            GroupCode = 7
            CurrentLine = AUTOFON(TATE * 3 + 1)
            WriteGroupString(GroupCode, CurrentLine)
        Else
            ' Otherwise the first of slots 1–20 whose DXFON name and DXFONT direction both match
            ' is used, and the jump keeps its index. With no match, style 1 is used for horizontal
            ' text and 5 for vertical, giving TEXTSTY followed by "5".
            For CurrentIndex = 1 To 20
                If DXFON(CurrentIndex) = CurrentFont And DXFONT(CurrentIndex) = TATE Then ''***文字型式名文字高さ方向 異なる場合は、その便番号を使う*** 
                    GoTo A400
                End If
            Next
            If TATE = 0 Then
                CurrentIndex = 1
            Else
                CurrentIndex = 5
            End If
A400:
            GroupCode = 7
            CurrentLine = TEXTSTY & Format(CurrentIndex, "#")
            WriteGroupString(GroupCode, CurrentLine)
        End If
        ' PlacementRow 0 is left justification, which needs neither group 72 nor the second point.
        If PlacementRow = 0 Then Exit Sub

        GroupCode = 72
        ScratchShort = PlacementRow
        WriteGroupInteger(GroupCode, ScratchShort)
        GroupCode = 11
        DrawX = DxEndX
        WriteDxfX()
        GroupCode = 21
        DrawY = DxEndY
        WriteDxfY()
    End Sub
    ''' <summary>
    ''' Horizontal and vertical text are written in separate branches. Group 72 is written when
    ''' PlacementRow is above 0; the second point 11/21 is also written when PlacementColumn exceeds
    ''' 1; and 73 comes after GOSUBA2000ACDB only when PlacementColumn is above 1. Unlike
    ''' GOSUBDXTEXT13, the first point is used as given, and the style search covers slots 1–9 and
    ''' falls back to 1 for both directions.
    ''' </summary>
    Private Sub GOSUBDXTEXT() 'DXTEXT(BBB) ''文字要素 (赤表現,角度は印字角度scara+90゜ )  TEXT TATEはA[1],YOKOをA≠[1]で分離する
        If Acad2000Flag < 1 Then
            GOSUBDXTEXT13()
            Exit Sub
        End If
        OUTLY = TATE + TEXFUTO * 2 + 1
        LineWriteMode = 0
        _entityType = "TEXT"
        _dxfLineStyle = "CONTINUOUS"
        DxfColor = DxfColorCodes(LineWriteMode)
        WriteDxfEntityHeader()
        If TATE = 0 Then
            GroupCode = 10
            DrawX = DxStartX
            WriteDxfX()
            DrawY = DxStartY
            GroupCode = 20
            WriteDxfY()
            GroupCode = 40
            RunLength = TextHeight
            WriteDxfRadius()
            GroupCode = 1
            CurrentLine = SDTEX
            WriteGroupString(GroupCode, CurrentLine)
            If RotationAngle <> 0 Then
                GroupCode = 50
                ScratchShort = RotationAngle
                WriteGroupInteger(GroupCode, ScratchShort)
                RotationAngle = KAIM
            End If
            GroupCode = 41
            Angle = CharWidth / TextHeight * TextWidth2
            WriteGroupReal(GroupCode, Angle)
            If TEXITA = 1 Then
                GroupCode = 51
                ScratchShort = 15
                WriteGroupInteger(GroupCode, ScratchShort)
            End If
            If AUTOFON(1) <> "" Then
                CurrentLine = AUTOFON(TATE * 3 + 1)
            Else
                For CurrentIndex = 1 To 9
                    If DXFON(CurrentIndex) = CurrentFont And DXFONT(CurrentIndex) = TATE Then   ''***文字型式名文字高さ方向 異なる場合は、その便番号を使う*** 
                        CurrentLine = CurrentFont
                        GoTo A300
                    End If
                Next
                CurrentIndex = 1
A300:
                CurrentLine = TEXTSTY & Format(CurrentIndex, "#")
            End If
            GroupCode = 7
            WriteGroupString(GroupCode, CurrentLine)
            If PlacementRow > 0 Then
                GroupCode = 72
                ScratchShort = PlacementRow
                WriteGroupInteger(GroupCode, ScratchShort)
            End If
            If PlacementRow > 0 Or PlacementColumn > 1 Then
                GroupCode = 11
                DrawX = DxEndX
                WriteDxfX()
                DrawY = DxEndY
                GroupCode = 21
                WriteDxfY()
            End If
            GOSUBA2000ACDB()
            If PlacementColumn > 1 Then
                GroupCode = 73
                ScratchShort = PlacementColumn
                WriteGroupInteger(GroupCode, ScratchShort)
            End If
            ''ﾖｺのとき説明終わり
        Else 'TATE<>0
            ' A one-character string turns SavedAlignX 3 into 1. With STROKEFONT 1 and SavedAlignY
            ' 3, TLEN is divided by the string length, e.g. TLEN 30 over 5 characters gives
            ' TextWidth 6. A font starting with "@" and _rotate90 1 is turned back by 90 degrees.
            If Len(SDTEX) = 1 And SavedAlignX = 3 Then SavedAlignX = 1
            If STROKEFONT = 1 And SavedAlignY = 3 Then TextWidth = TLEN / Len(SDTEX)
            If Microsoft.VisualBasic.Left(CurrentFont, 1) = "@" And _rotate90 = 1 Then RotationAngle = RotationAngle - 90
            GroupCode = 10
            DrawX = DxStartX
            WriteDxfX()
            GroupCode = 20
            DrawY = DxStartY
            WriteDxfY()
            ' In this branch TextWidth is the height and TextHeight/TextWidth the width factor,
            ' written only when it differs from the DXF default of 1; e.g. TextHeight 4 and
            ' TextWidth 6 give about 0.667.
            GroupCode = 40
            RunLength = TextWidth
            WriteDxfRadius()
            GroupCode = 1
            CurrentLine = SDTEX
            WriteGroupString(GroupCode, CurrentLine)
            If RotationAngle <> 0 Then
                GroupCode = 50
                ScratchShort = RotationAngle
                WriteGroupInteger(GroupCode, ScratchShort)
                RotationAngle = KAIM
            End If
            GroupCode = 41
            Angle = TextHeight / TextWidth
            If Angle <> 1 Then WriteGroupReal(GroupCode, Angle)
            ' Vertical text takes an oblique angle of -15, against 15 for horizontal text.
            If TEXITA = 1 Then
                GroupCode = 51
                ScratchShort = -15
                WriteGroupInteger(GroupCode, ScratchShort)
            End If 'FLAG20010702
            If AUTOFON(1) <> "" Then
                CurrentLine = AUTOFON(TATE * 3 + 1)
            Else
                For CurrentIndex = 1 To 9
                    If DXFON(CurrentIndex) = CurrentFont And DXFONT(CurrentIndex) = TATE Then
                        GoTo A310
                    End If
                Next
                CurrentIndex = 1
A310:
                CurrentLine = TEXTSTY & Format(CurrentIndex, "#")
            End If
            GroupCode = 7
            WriteGroupString(GroupCode, CurrentLine)
            If PlacementRow > 0 Then
                GroupCode = 72
                ScratchShort = PlacementRow
                WriteGroupInteger(GroupCode, ScratchShort)
            End If
            If PlacementRow > 0 Or PlacementColumn > 1 Then
                GroupCode = 11
                DrawX = DxEndX
                WriteDxfX()
                DrawY = DxEndY
                GroupCode = 21
                WriteDxfY()
            End If
            GOSUBA2000ACDB()
            If PlacementColumn > 1 Then
                GroupCode = 73
                ScratchShort = PlacementColumn
                WriteGroupInteger(GroupCode, ScratchShort)
            End If
            ''世ﾀﾃの説明終わり
        End If
    End Sub

End Class
