' Lays out text for drawing output. Helpers decode a packed attribute word into layer, colour and
' stroke width, keep a table of up to 20 distinct font/direction pairs, and convert point sizes to
' millimetres. GOSUBMTEXP drives the layout: it copies the source box and text into shared working
' fields and splits the text with GOSUBTEXTBUN, which measures with FindHorizontalBreak or
' GOSUBTBUNV and then splits kana ranges in GOSUBKANACHECK. It then computes a box for each line
' and passes it to GOSUBTEXPYOKO or GOSUBTEXPTATE. GOSUBTEXPYOKO picks one of the alignment
' routines to set anchor and start points before GOSUBTEXTOUT. All shown routines are
' parameterless and depend on form-level fields set by earlier steps.
Partial Friend Class TextLayoutForm
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Unpacks ZOKU as bit fields: bits 0–3 plus 1 give LineWriteMode, bits 4–7 give Weight, bits
    ''' 8–12 plus 1 give ColourCount. Integer division binds tighter than And, so each field is
    ''' shifted before masking. Example: ZOKU = 291 gives 3 → 4, 18 And 15 = 2, 1 → 2, so OUTLY = 6.
    ''' DxWeight rounds the looked-up stroke width × 100 to the nearest integer, e.g. 0.35 → 35.
    ''' </summary>
    Private Sub GOSUBLINECE()
        '製図文字属性処理
        LineWriteMode = (ZOKU And 15) + 1 '配列位置
        Weight = ZOKU \ 16 And 15 '線色
        ColourCount = (ZOKU \ 256 And 31) + 1 '配列位置
        OUTLY = Weight + 4 'LY(ｵﾌﾗｲﾝ用線色レイヤー)
        ComponentUsage(0, OUTLY) = 1 '使用レイヤー
        LineWeightIndex = LineWeightCodes(Weight) '色の配列位置
        ComponentUsage(3, LineWeightIndex) = 1 '使用色

        '文字の線幅を求める
        'DIのFONに使用
        DxWeight = Int(LineWeightStrings(LineWeightIndex) * 100 + 0.5) '文字の線幅

    End Sub
    ''' <summary>
    ''' Looks up the (CurrentFont, TATE) pair in DXFON/DXFONT and returns early on a hit, leaving
    ''' CurrentIndex at that entry. On a miss the finished loop leaves CurrentIndex at DXFONN + 1,
    ''' which equals the new entry after the append. When 20 entries are already stored, nothing is
    ''' added and CurrentIndex stays at 21.
    ''' </summary>
    Private Sub GOSUBFONTGET()
        '文字スタイル確定
        For CurrentIndex = 1 To DXFONN
            If DXFON(CurrentIndex) = CurrentFont And DXFONT(CurrentIndex) = TATE Then Exit Sub
        Next CurrentIndex
        If DXFONN < 20 Then
            DXFONN = DXFONN + 1
            DXFON(DXFONN) = CurrentFont
            DXFONT(DXFONN) = TATE
        End If
    End Sub
    ''' <summary>
    ''' Converts FONTSIZ from points to millimetres (× 25.4 / 72) and scales it by the ratio for the
    ''' writing direction. For example, 10 pt with ratio 1 gives 3.53 mm. Results below 0.1 become
    ''' 0.1.
    ''' </summary>
    Private Sub GOSUBTSIZE()
        'サイズ 
        If TATE = 0 Then '横書きの時
            TextHeight = FONTSIZ * 25.4 / 72 * HorizontalRatio1 '文字幅(文字幅の係数は実行時にHorizontalRatio1に設定済み)
        Else
            TextHeight = FONTSIZ * 25.4 / 72 * VerticalRatio1
        End If

        If TextHeight < 0.1 Then TextHeight = 0.1
    End Sub
    Private Sub GOSUBMTEXP() 'Mテキスト写像処理

        ' When _excelVersion is 12 or more and the text belongs to a figure, the shape rotation is
        ' subtracted. Adding 360 before Mod keeps the angle in 0–359; e.g. 30 − 90 + 360 = 300.
        If _excelVersion >= 12 And FigureFlag > 0 Then
            RotationAngle = (RotationAngle - _rotation + 360) Mod 360
        End If

        ' SINKAI and COSKAI are read by every layout step below and by the alignment routines.
        ' Several line pitches are divided by COSKAI, which stretches them for tilted text.
        SINKAI = Math.Sin(RotationAngle * Math.PI / 180) '回転の計算
        COSKAI = Math.Cos(RotationAngle * Math.PI / 180)

        '変数クリア
        FURIALL = ""
        FURIGYOUM1 = 0 '怪しい 12/26 1996
        '縦横ピッチの決定
        If TATE = 0 Then
            ' MPICH, the character pitch used by the line-width checks, is the pitch of the
            ' current writing direction.
            MPICH = YOKOPICH
        Else
            MPICH = TATEPICH
        End If
        ' The text and box are copied from the A-suffixed source fields, so the steps below can
        ' move BoxLeft..BoxTop per line while XBA..YEA keep the original box.
        TextContent = TEXA
        BoxLeft = XBA
        BoxBottom = YBA
        BoxRight = XEA
        BoxTop = YEA
        TextHeight = MAINTH
        KAIM = RotationAngle
        GOSUBTEXC()
        '変換もとの文字列の配置設定
        If AlignX >= 4 Then 'データが不正な場合
            If TATE = 1 Then
                AlignX = 1 '縦書きは常に中央価格
            ElseIf RotationAngle = 90 Or TEXTN = 0 Then
                AlignX = 2
            ElseIf RotationAngle < 0 And RotationAngle <> -90 Then
                AlignX = 2
            Else
                AlignX = 0
            End If
        End If
        If FigureFlag = 0 Then  '独立した文字
            If TATE = 0 Then '横書きテキストの時
                ' Line width is the box width minus the margin on both sides and the indent,
                ' converted from points (TEXIND × INDPOINT × 25.4 / 72 mm). AlignX = 3 subtracts
                ' the indent twice.
                WLEN = BoxRight - BoxLeft - XOffset * 2 - TEXIND * INDPOINT * 25.4 / 72 '文字を割り付ける領域
                If AlignX = 3 Then WLEN = BoxRight - BoxLeft - XOffset * 2 - TEXIND * INDPOINT * 25.4 / 72 * 2 '1999/09/16 ｿｳ1.6新機能
                GOSUBTEXTBUN() '文字列を各行にバラバラにする処理
                If FONTPOZY = XLDISTRIBUTED Or FONTPOZY = XLJUSTIFY Then
                    '均等割付の場合
                    For TextGroupCount = 1 To TGYON
                        ' Distributed: the box height is split into TGYON equal bands, with the
                        ' first line in the band nearest YBA. Example: YBA 0, YEA 30, TGYON 3,
                        ' FURITH 0, COSKAI 1 gives bands 0–10, 10–20 and 20–30.
                        BoxBottom = YBA + FURITH / COSKAI + (YEA - YBA) / TGYON * (TextGroupCount - 1)
                        BoxTop = BoxBottom + (YEA - YBA) / TGYON
                        TextContent = TBUN(TextGroupCount)
                        GOSUBTEXPYOKO() '文字データを写像する
                    Next TextGroupCount
                Else
                    '中央配置
                    'ルート
                    If AlignY = 0 Then
                        BoxBottom = YBA + FURITH / COSKAI
                    End If
                    '中央
                    If AlignY = 1 Then
                        ' Line pitch is (MAINTH × TATEPICH + FURITH + 0.5) / COSKAI. Example: YBA
                        ' 0, YEA 20, MAINTH 3, TATEPICH 1.5, FURITH 0, TGYON 2, COSKAI 1 gives
                        ' pitch 5 and a first bottom of 10 − 5 = 5, so the lines span 5–10 and
                        ' 10–15.
                        BoxBottom = (YEA + YBA) / 2 - (MAINTH * TATEPICH + FURITH + 0.5) * TGYON / COSKAI / 2 + FURITH / COSKAI / 2
                    End If

                    '上付き下付きの開始位置
                    If AlignY <> 0 And AlignY <> 1 Then
                        ' Any other AlignY places the block so its last line ends at YEA.
                        BoxBottom = YEA - (MAINTH * TATEPICH + FURITH + 0.5) * TGYON / COSKAI
                    End If
                    For TextGroupCount = 1 To TGYON
                        BoxTop = BoxBottom + (MAINTH * TATEPICH + FURITH + 0.5) / COSKAI '１行あたりの文字列の占める領域
                        TextContent = TBUN(TextGroupCount)
                        GOSUBTEXPYOKO() '文字データを写像する
                        ' Each line's top becomes the next line's bottom, so lines stack toward
                        ' YEA in text order.
                        BoxBottom = BoxTop
                    Next TextGroupCount
                End If
            Else '縦書きテキストの時
                ' Vertical text measures along the box height instead; AlignY = 3 again removes
                ' the indent at both ends.
                WLEN = BoxTop - BoxBottom - YOffset * 2 - TEXIND * INDPOINT * 25.4 / 72 '文字を割り付ける領域
                If AlignY = 3 Then WLEN = BoxTop - BoxBottom - YOffset * 2 - TEXIND * INDPOINT * 25.4 / 72 * 2 '1999/09/16 ｿｳ1.6新機能
                GOSUBTEXTBUN() '文字列を各行にバラバラにする処理
                If FONTPOZX = XLDISTRIBUTED Or FONTPOZX = XLJUSTIFY Then
                    '均等割付の場合
                    For TextGroupCount = 1 To TGYON
                        ' Distributed columns: the box width is split into TGYON equal strips,
                        ' filled from XEA toward XBA with the first line in the rightmost strip.
                        BoxRight = XEA - FURITH / COSKAI - (XEA - XBA) / TGYON * (TextGroupCount - 1)
                        BoxLeft = BoxRight - (XEA - XBA) / TGYON
                        TextContent = TBUN(TextGroupCount)
                        GOSUBTEXPTATE() '文字データを写像する
                    Next TextGroupCount
                Else
                    '中央配置

                    '上付き下付きの開始位置
                    If AlignX = 0 Then BoxRight = XBA + (MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25)) * TGYON / COSKAI

                    '中央
                    If AlignX = 1 Then BoxRight = (XEA + XBA) / 2 + ((MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25)) * TGYON - FURITH * (1 + FURIITA * 0.25)) / COSKAI / 2

                    '開始地点の設定
                    If AlignX > 1 Then BoxRight = XEA - FURITH / COSKAI

                    ' Column pitch is (MAINTH × TATEPICH + FURITH × (1 + FURIITA × 0.25)) /
                    ' COSKAI. AlignX 0 places the first right edge so the TGYON columns end at
                    ' XBA, 1 centres the block, and above 1 starts at XEA less the kana height.
                    ' Each column's left edge becomes the next column's right edge.
                    For TextGroupCount = 1 To TGYON
                        BoxLeft = BoxRight - (MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25)) / COSKAI
                        TextContent = TBUN(TextGroupCount)
                        GOSUBTEXPTATE() '文字データを写像する
                        BoxRight = BoxLeft
                    Next TextGroupCount
                End If
            End If
        Else '寸法、引き出し線の場合
            ' For figure text, the shape centre (XCA, YCA) is the pivot used by
            ' GOSUBMOZIHANNIKAITEN. Margins come from ZUTEXTL/R/T/B scaled by COSKAI instead of
            ' XOffset/YOffset.
            XCA = _shapeLeft + _shapeWidth / 2 '回転中心座標
            YCA = _shapeTop + _shapeHeight / 2
            If TATE = 0 Then '横書きテキストの時
                WLEN = BoxRight - BoxLeft - (ZUTEXTL + ZUTEXTR) - TEXIND * INDPOINT * 25.4 / 72 '文字を割り付ける領域9808
                If AlignX = 3 Then WLEN = BoxRight - BoxLeft - (ZUTEXTL + ZUTEXTR) - TEXIND * INDPOINT * 25.4 / 72 * 2
                GOSUBTEXTBUN() '文字列を各行にバラバラにする処理

                '上付き下付きの開始位置
                If AlignX = 0 Then
                    BoxLeft = XBA + ZUTEXTL * COSKAI
                ElseIf AlignX = 2 Then
                    BoxRight = XEA - ZUTEXTR * COSKAI
                End If
                If AlignY = 0 Then
                    BoxBottom = YBA + (FURITH + ZUTEXTT) * COSKAI
                ElseIf AlignY = 2 Then
                    BoxTop = YEA - ZUTEXTB * COSKAI
                End If
                If AlignX = 3 Then '1999/09/16 ｿｳ1.6新機能 中央右
                    WLEN = BoxRight - BoxLeft - (ZUTEXTL + ZUTEXTR) - TEXIND * INDPOINT * 25.4 / 72 * 2
                End If

                If AlignY = 1 Then '1999/09/16 ｿｳ1.6新機能 '中央
                    ' Centring here uses TGYON − 1 pitches multiplied by COSKAI. Example: YEA 20,
                    ' YBA 0, pitch 5, TGYON 3, COSKAI 1 gives a bottom of 10 − 5 = 5.
                    BoxBottom = (YEA + YBA) / 2 - (MAINTH * TATEPICH + FURITH + 0.5) * (TGYON - 1) * COSKAI / 2
                End If
                If AlignY > 1 Then '1999/09/16 ｿｳ1.6新機能
                    BoxBottom = YEA - (MAINTH * TATEPICH + FURITH + 0.5) * TGYON * COSKAI
                End If
                ' BoxTop is set equal to BoxBottom, replacing any BoxTop set above, so each line
                ' box starts with zero height before rotation.
                BoxTop = BoxBottom
                GOSUBMOZIHANNIKAITEN() '半径と回転方向の設定
                For TextGroupCount = 1 To TGYON
                    ' From the second line on, all four edges move one pitch along (SINKAI,
                    ' COSKAI), across the text direction. For an unrotated line that is +pitch in
                    ' Y only.
                    If TextGroupCount > 1 Then '1行目でないとき
                        BoxLeft = BoxLeft + (MAINTH * TATEPICH + FURITH + 0.5) * SINKAI
                        BoxRight = BoxRight + (MAINTH * TATEPICH + FURITH + 0.5) * SINKAI
                        BoxBottom = BoxBottom + (MAINTH * TATEPICH + FURITH + 0.5) * COSKAI
                        BoxTop = BoxTop + (MAINTH * TATEPICH + FURITH + 0.5) * COSKAI
                    End If
                    TextContent = TBUN(TextGroupCount)
                    GOSUBTEXPYOKO() '文字データを写像する
                Next TextGroupCount
            Else '縦書きテキストの時
                WLEN = BoxTop - BoxBottom - (ZUTEXTL + ZUTEXTR) - TEXIND * INDPOINT * 25.4 / 72 '文字を割り付ける領域9808
                If AlignY = 3 Then WLEN = BoxTop - BoxBottom - (ZUTEXTL + ZUTEXTR) - TEXIND * INDPOINT * 25.4 / 72 * 2
                GOSUBTEXTBUN() '文字列を各行にバラバラにする処理

                '上付き下付きの開始位置
                If AlignX = 0 And COSKAI > 0 Then '1999/09/16 ｿｳ1.6新機能 左
                    ' The vertical pitch adds the kana height widened by FURIITA. When COSKAI is
                    ' negative, the start is measured from XBA and BoxBottom/BoxTop become
                    ' YEA/YBA.
                    BoxRight = XEA - (MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25) + ZUTEXTR)
                End If
                If AlignX = 0 And COSKAI < 0 Then '1999/09/16 ｿｳ1.6新機能 左
                    BoxRight = XBA + (MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25) + ZUTEXTR)
                    BoxBottom = YEA
                    BoxTop = YBA
                End If

                If AlignX = 1 Then '1999/09/16 ｿｳ1.6新機能 中央
                    BoxRight = (XEA + XBA) / 2 + ((MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25)) * TGYON - FURITH * (1 + FURIITA * 0.25) + ZUTEXTR) * COSKAI / 2
                End If

                If AlignX = 2 And COSKAI > 0 Then '1999/09/16 ｿｳ1.6新機能  右
                    BoxRight = XEA - (FURITH + ZUTEXTR) * COSKAI
                End If
                If AlignX = 2 And COSKAI < 0 Then '1999/09/16 ｿｳ1.6新機能 右
                    BoxRight = XBA + (MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25) + ZUTEXTR)
                    BoxBottom = YEA
                    BoxTop = YBA
                End If
                If AlignX > 2 And COSKAI > 0 Then BoxRight = XEA - (MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25) + ZUTEXTR)
                If AlignX > 2 And COSKAI < 0 Then
                    BoxRight = XBA + (MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25) + ZUTEXTR)
                    BoxBottom = YEA
                    BoxTop = YBA
                End If
                ' BoxLeft equals BoxRight, so each column box starts with zero width. Later
                ' columns move by −pitch × COSKAI in X and +pitch × SINKAI in Y.
                BoxLeft = BoxRight
                GOSUBMOZIHANNIKAITEN() '半径と回転方向の設定
                For TextGroupCount = 1 To TGYON
                    If TextGroupCount > 1 Then '1行目でないとき
                        BoxLeft = BoxLeft - (MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25)) * COSKAI
                        BoxRight = BoxRight - (MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25)) * COSKAI
                        BoxBottom = BoxBottom + (MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25)) * SINKAI
                        BoxTop = BoxTop + (MAINTH * TATEPICH + FURITH * (1 + FURIITA * 0.25)) * SINKAI
                    End If
                    TextContent = TBUN(TextGroupCount)
                    GOSUBTEXPTATE() '文字データを写像する
                Next TextGroupCount
            End If '寸法、引き出し線の場合
        End If

    End Sub

    ''' <summary>
    ''' Rotates the corners (BoxLeft, BoxBottom) and (BoxRight, BoxTop) about (XCA, YCA): x' = XCA +
    ''' dx·CosRotation + dy·SinRotation and y' = YCA + dy·CosRotation − dx·SinRotation. Example: dx
    ''' 10, dy 0 with cos 0 and sin 1 gives (XCA, YCA − 10). Offsets are read before each corner is
    ''' overwritten.
    ''' </summary>
    Private Sub GOSUBMOZIHANNIKAITEN() '半径と回転方向の設定

        StartX2 = BoxLeft - XCA '半径
        StartY2 = BoxBottom - YCA
        BoxLeft = XCA + StartX2 * CosRotation + StartY2 * SinRotation '新しい点
        BoxBottom = YCA + StartY2 * CosRotation - StartX2 * SinRotation '（StartX2,StartY2）
        StartX2 = BoxRight - XCA
        StartY2 = BoxTop - YCA
        BoxRight = XCA + StartX2 * CosRotation + StartY2 * SinRotation
        BoxTop = YCA + StartY2 * CosRotation - StartX2 * SinRotation
    End Sub
    ''' <summary>
    ''' Splits TextContent into TBUN(1..TGYON), consuming it from the front. A leading LF becomes an
    ''' empty line; otherwise the measuring routine returns a break position CurrentIndex and the
    ''' text before it is stored, skipping the break character when it is an LF (CharCode = 10).
    ''' KYUSEIKAIGYOU counts lines of finished paragraphs, so TGYON − KYUSEIKAIGYOU is the current
    ''' paragraph's line count. Example: "AB", LF, "CD" gives "AB" and "CD".
    ''' </summary>
    Private Sub GOSUBTEXTBUN() '文字列を各行にバラバラにする処理

        '文字列を横文字列長さで割ってTBUN(n)に行の入った配列を作る
        TGYON = 0
        KYUSEIKAIGYOU = 0
        While True
            ' A leading LF yields an empty line; e.g. A, LF, LF, B gives "A", "", "B".
            ' CurrentIndex = 2 drops just that character.
            If Strings.Left(TextContent, 1) = vbLf Then '改行コード(Char(10))のとき次行へ
                TGYON = TGYON + 1
                KYUSEIKAIGYOU = KYUSEIKAIGYOU + 1
                TBUN(TGYON) = ""
                CurrentIndex = 2
                '引き続き、列長さチェック
            Else 'それ以外のとき（必ず)
                '文字の大きさの計算
                If TATE = 0 Then FindHorizontalBreak() Else GOSUBTBUNV()
                '横文字列長さチェック
                TGYON = TGYON + 1
                ' Keeps the characters before the break. The character at CurrentIndex starts the
                ' next line unless it is the LF.
                TBUN(TGYON) = Strings.Left(TextContent, CurrentIndex - 1) 'バラバラにする
                If CharCode = 10 Then '改行コードの時
                    CurrentIndex = CurrentIndex + 1
                    '次行との間における改行コードの処理
                    If (TATE = 0 And AlignX = 3) Or (TATE = 1 And AlignY = 3) Then
                        If KYUSEIKAIGYOU + 1 = TGYON Then '空白行の時
                            KYUSEIKAIGYOU = KYUSEIKAIGYOU + 1
                        Else
                            Dim AR As String = ""
                            Dim L7, L8 As Short
                            LengthFactorA = 0
                            For InnerIndex = KYUSEIKAIGYOU + 1 To TGYON
                                AR = AR & TBUN(InnerIndex) '行の文字を連結
                            Next InnerIndex
                            For InnerIndex = 1 To Len(AR) '文字列を分解
                                CharCode = Asc(Mid(AR, InnerIndex, 1))
                                ' Horizontal text counts Asc codes 1–255 as 0.5 and others as 1;
                                ' vertical text counts every character as 1.
                                If TATE = 0 And 0 < CharCode And CharCode < 256 Then
                                    CharFactorA = 0.5
                                Else
                                    CharFactorA = 1
                                End If
                                LengthFactorA = LengthFactorA + CharFactorA
                            Next InnerIndex
                            ' Int(−x) × −1 rounds up the paragraph width divided by its line
                            ' count. Example: 10 full-width characters over 3 lines gives 4, and
                            ' the loop below splits them 4, 4, 2, with the last slot taking the
                            ' remainder.
                            L7 = Int(-LengthFactorA / (TGYON - KYUSEIKAIGYOU)) * -1 '文字列を行数で割る
                            L8 = 1 '開始点
                            LengthFactorA = 0
                            For InnerIndex = 1 To Len(AR) '文字列を分解
                                CharCode = Asc(Mid(AR, InnerIndex, 1))
                                If TATE = 0 And 0 < CharCode And CharCode < 256 Then
                                    CharFactorA = 0.5
                                Else
                                    CharFactorA = 1
                                End If
                                LengthFactorA = LengthFactorA + CharFactorA
                                '文字列が規定値を超えたとき
                                If LengthFactorA > L7 Then
                                    '次行へ移る場合
                                    KYUSEIKAIGYOU = KYUSEIKAIGYOU + 1
                                    ' A line ends before the character that passed L7. That
                                    ' character opens the next line, with its own width as the new
                                    ' running total.
                                    TBUN(KYUSEIKAIGYOU) = Mid(AR, L8, InnerIndex - L8)
                                    L8 = InnerIndex
                                    LengthFactorA = CharFactorA
                                    '最後の行に達した時
                                    If KYUSEIKAIGYOU + 1 = TGYON Then
                                        KYUSEIKAIGYOU = KYUSEIKAIGYOU + 1
                                        TBUN(KYUSEIKAIGYOU) = Mid(AR, L8, Len(AR) - L8 + 1)
                                        Exit For
                                    End If
                                End If
                            Next InnerIndex
                        End If
                    End If
                End If
            End If
            ' Stops once CurrentIndex is past the end; otherwise the consumed part, including a
            ' skipped LF, is cut from the front.
            If Len(TextContent) - CurrentIndex + 1 <= 0 Then Exit While 'すべてを処理した時
            TextContent = Strings.Right(TextContent, Len(TextContent) - CurrentIndex + 1) '次の語句へ
        End While

        '次行との間の処理
        GOSUBKANACHECK()
    End Sub
    ''' <summary>
    ''' Needs non-empty TextContent, since Asc of an empty string raises ArgumentException. Returns
    ''' with CurrentIndex at the first character that overflows WLEN, or at an LF. Width wrapping
    ''' happens only when TXTKAI is nonzero and ASIZE and TXTFIT are 0; otherwise only LFs break
    ''' lines.
    ''' </summary>
    Private Sub FindHorizontalBreak() '行の長さのチェック 横書き版
        CharCode = Asc(Strings.Left(TextContent, 1)) '最初の1文字目を調べる
        If 0 < CharCode And CharCode < 256 Then
            LengthFactorA = 0.5
        Else
            LengthFactorA = 1
        End If
        For CurrentIndex = 2 To Len(TextContent)
            CharCode = Asc(Mid(TextContent, CurrentIndex, 1))
            If 0 < CharCode And CharCode < 256 Then
                CharFactorA = 0.5
            Else
                CharFactorA = 1
            End If
            ' Width is (units × MPICH − last units × (MPICH − 1)) × TextWidth, so pitch applies to
            ' every character except the last. Example: two full-width characters at MPICH 1.2
            ' give 2.2 × TextWidth.
            LengthFactorA = LengthFactorA + CharFactorA
            '文字列長さ
            If (LengthFactorA * MPICH - CharFactorA * (MPICH - 1)) * TextWidth > WLEN And TXTKAI <> 0 And ASIZE = 0 And TXTFIT = 0 Then Exit Sub
            If CharCode = 10 Then Exit Sub '改行コードの場合、ここで終了
        Next CurrentIndex
        ' Reaching the end is reported as an LF so the caller closes the line; CurrentIndex is Len
        ' + 1 from the finished loop.
        CharCode = 10 '文字列を行最後まで調べた時（改行コードの擬制）
        CharFactorA = 0.5
    End Sub

    ''' <summary>
    ''' The first character counts 1 and each later character adds MPICH; the total × TextHeight is
    ''' checked against WLEN. Example: MPICH 1.2, TextHeight 5, WLEN 20 gives 11, 17, then 23 at the
    ''' fourth character, so three fit. At the end, CharCode keeps the last character's code rather
    ''' than 10.
    ''' </summary>
    Private Sub GOSUBTBUNV() '行の長さのチェック 縦書き版

        LengthFactorA = 1 '初期値は半角1文字高さ分
        For CurrentIndex = 2 To Len(TextContent)
            CharCode = Asc(Mid(TextContent, CurrentIndex, 1))
            CharFactorA = MPICH
            LengthFactorA = LengthFactorA + CharFactorA
            '文字列長さ
            If LengthFactorA * TextHeight > WLEN And TXTKAI <> 0 And ASIZE = 0 Then Exit Sub
            If CharCode = 10 Then Exit Sub '改行コードの場合、ここで終了
        Next CurrentIndex
        CharFactorA = 0
    End Sub

    ''' <summary>
    ''' Splits any kana range FURINO(0,k)..FURINO(1,k) that spans a line boundary. InnerIndex is the
    ''' running character count at each line end except the last. For a range containing it, entries
    ''' k..FURINN shift up one slot, range k is cut to end at InnerIndex, and the copy at k+1 starts
    ''' at InnerIndex + 1 with the original end.
    ''' </summary>
    Private Sub GOSUBKANACHECK() '次行とのかな合わせ処理
1:
        InnerIndex = 0
        For TextGroupCount = 1 To TGYON - 1
            InnerIndex = InnerIndex + Len(TBUN(TextGroupCount))   '代入文字数
            For CurrentIndex = 1 To FURINN 'かな指定のチェック
                If (FURINO(0, CurrentIndex) <= InnerIndex And InnerIndex < FURINO(1, CurrentIndex)) Then 'かな指定範囲内の時
                    For _searchPosition = FURINN To CurrentIndex Step -1 'かな指定を一つづつ移し
                        FURIS(_searchPosition + 1) = FURIS(_searchPosition)
                        FURINO(0, _searchPosition + 1) = FURINO(0, _searchPosition)
                        FURINO(1, _searchPosition + 1) = FURINO(1, _searchPosition)
                    Next _searchPosition
                    FURINN = FURINN + 1
                    FURINO(1, CurrentIndex) = InnerIndex   '現在位置を次行かな指定開始点に
                    FURINO(0, CurrentIndex + 1) = InnerIndex + 1 '現在位置を次行かな指定終了点に
                    ' The kana moved to the next line are proportional to the base characters
                    ' landing there: length × (end − InnerIndex) / (end − start + 1). Example:
                    ' range 3..6 with 8 kana and boundary 4 gives 8 × 2 / 4 = 4. The count is
                    ' clamped to 1..length − 1.
                    _matchPosition = Len(FURIS(CurrentIndex + 1)) * (FURINO(1, CurrentIndex + 1) - InnerIndex) / (FURINO(1, CurrentIndex + 1) - FURINO(0, CurrentIndex) + 1) '追加するかな文字の位置
                    If _matchPosition < 1 Then
                        _matchPosition = 1
                    ElseIf _matchPosition >= Len(FURIS(CurrentIndex)) Then
                        _matchPosition = Len(FURIS(CurrentIndex)) - 1
                    End If
                    ' If the first kana to move is in the listed small kana or ん (InStr above 1),
                    ' one more kana moves, so the next line's kana start one character earlier.
                    If InStr("ぁぃぅぇぉっゃゅょゎんァィゥェォッャュョヮン", Mid(FURIS(CurrentIndex), Len(FURIS(CurrentIndex)) - _matchPosition + 1, 1)) > 1 Then
                        _matchPosition = _matchPosition + 1
                    End If
                    ' FURIS(k+1) still holds the copy made by the shift, so both parts are cut
                    ' from FURIS(k).
                    FURIS(CurrentIndex + 1) = Strings.Right(FURIS(CurrentIndex), _matchPosition) '次行表示かな文字のセット
                    FURIS(CurrentIndex) = Strings.Left(FURIS(CurrentIndex), Len(FURIS(CurrentIndex)) - _matchPosition) '前行かな文字の短縮
                    ' Restarts the scan because the indices shifted. The cut range now ends at
                    ' InnerIndex and fails InnerIndex < end, so the same split is not repeated.
                    GoTo 1
                End If
            Next CurrentIndex
        Next TextGroupCount

    End Sub
    ''' <summary>
    ''' Places one horizontal line. It refreshes the size and main font attributes, then picks the
    ''' routine for AlignY (3 treated as 1) and AlignX, which sets anchor EndX/EndY and start
    ''' StartX2/StartY2. Any other pair falls back to AlignY 2, AlignX 0. The distributed routines
    ''' set SavedStartX/Y themselves and jump past SYAMEN1.
    ''' </summary>
    Private Sub GOSUBTEXPYOKO() '文字データを写像する(横書き)
        If TextContent = "" Then Exit Sub '文字列が空欄の時は役割終わり
        If AlignY = 3 Then AlignY = 1
        CharAdvance = TextWidth
        TextHeight = MAINTH
        GOSUBTEXC() '変数の修正
        CurrentFont = MAINFONT '一時変数に格納
        TEXFUTO = MAINFUTO
        TEXITA = MAINITA
        ColourCount = MAINCOL
        SavedAlignX = AlignX
        SavedAlignY = AlignY
        If AlignY = 0 And AlignX = 0 Then
            GOSUBYOKOUEHIDARI()
        ElseIf AlignY = 0 And AlignX = 1 Then
            GOSUBYOKOUENAKA()
        ElseIf AlignY = 0 And AlignX = 2 Then
            GOSUBYOKOUEMIGI()
        ElseIf AlignY = 0 And AlignX = 3 Then
            GOSUBYOKOUEKIN()
            GoTo SYAMEN2
        ElseIf AlignY = 1 And AlignX = 0 Then
            GOSUBYOKONAKAHIDARI()
        ElseIf AlignY = 1 And AlignX = 1 Then
            GOSUBYOKONAKANAKA()
        ElseIf AlignY = 1 And AlignX = 2 Then
            GOSUBYOKONAKAMIGI()
        ElseIf AlignY = 1 And AlignX = 3 Then
            GOSUBYOKONAKAKIN()
            GoTo SYAMEN2
        ElseIf AlignY = 2 And AlignX = 0 Then
            GOSUBYOKOSITAHIDARI()
        ElseIf AlignY = 2 And AlignX = 1 Then
            GOSUBYOKOSITANAKA()
        ElseIf AlignY = 2 And AlignX = 2 Then
            GOSUBYOKOSITAMIGI()
        ElseIf AlignY = 2 And AlignX = 3 Then
            GOSUBYOKOSITAKIN()
            GoTo SYAMEN2
        Else
            AlignY = 2
            AlignX = 0
            GOSUBYOKOSITAHIDARI()
        End If

SYAMEN1:
        ' Non-distributed lines save their anchor as SavedStartX/Y.
        SavedStartX = EndX '引き出し線とくっつけるためのバックアップ9608
        SavedStartY = EndY '引き出し線とくっつけるためのバックアップ9608
SYAMEN2:
        CenterX = StartX2
        ' The midline start is StartY2 less half the height. TextEndX/Y lie TLEN along the text
        ' direction (COSKAI, −SINKAI).
        CenterY = StartY2 - TextHeight / 2
        TextEndX = CenterX + TLEN * COSKAI
        TextEndY = CenterY - TLEN * SINKAI
        ' When Acad2000Flag is below 1, the column code is cleared and EndY is shifted instead:
        ' half a height for column 2, a full height for column 3. For example, TextHeight 4 adds 2
        ' or 4.
        If Acad2000Flag < 1 Then
            If PlacementColumn = 1 Then
                PlacementColumn = 0
            ElseIf PlacementColumn = 2 Then
                PlacementColumn = 0
                EndY = EndY + TextHeight / 2
            ElseIf PlacementColumn = 3 Then
                PlacementColumn = 0
                EndY = EndY + TextHeight
            End If
        End If
        GOSUBTEXTOUT() 'データセット
    End Sub

    '以下フォントに応じて頭出し点を移動する処理

    Private Sub GOSUBYOKOUEHIDARI() '横書き上揃え左
        ' Across these routines, PlacementRow 0/1/2/5 follows AlignX left/centre/right/distributed
        ' and PlacementColumn 3/2/1 follows AlignY 0/1/2, with 0 for distributed. FURITH × 0 adds
        ' nothing.
        PlacementRow = 0
        PlacementColumn = 3
        EndX = BoxLeft + XOffset + TEXIND * INDPOINT * 25.4 / 72
        EndY = BoxBottom + FURITH * 0 + YOffset
        ' For standalone text at a positive angle, CharAdvance is overwritten with the rise TLEN ×
        ' SINKAI, and EndY moves by it.
        If RotationAngle > 0 And FigureFlag = 0 Then CharAdvance = TLEN * SINKAI : EndY = EndY + CharAdvance '９５．６．１Ｙ軸を記入枠の最上部に変更
        ' The start is offset from the anchor by one TextHeight along (SINKAI, COSKAI).
        StartX2 = EndX + TextHeight * SINKAI
        StartY2 = EndY + TextHeight * COSKAI
    End Sub
    ''' <summary>
    ''' The start lies half the text length left of the box centre. Figure text with any rotation
    ''' anchors at the box's vertical middle. Other text raises the start by the full |TLEN ×
    ''' SINKAI| when the angle is positive, and the anchor by half of it when the angle is nonzero.
    ''' </summary>
    Private Sub GOSUBYOKOUENAKA() '横書き上揃え中央
        PlacementRow = 1
        PlacementColumn = 3
        EndX = (BoxLeft + BoxRight) / 2
        EndY = BoxBottom + YOffset
        StartX2 = EndX - TLEN * COSKAI / 2
        StartY2 = EndY + TextHeight
        If FigureFlag = 1 Then  '寸法の時 はみだしも考慮する
            If RotationAngle <> 0 And FigureFlag = 1 Then EndY = (BoxBottom + BoxTop) / 2 '文字列を中央高さ
        Else
            If RotationAngle > 0 Then StartY2 = StartY2 + System.Math.Abs(TLEN * SINKAI) '文字列を中央高さ
            If RotationAngle <> 0 Then EndY = EndY + System.Math.Abs(TLEN * SINKAI / 2)
        End If
    End Sub
    ''' <summary>
    ''' The start lies a full text length left of the anchor. Only FigureFlag = 1 skips the rotation
    ''' shift, which adds |TLEN × SINKAI| to the start for positive angles and to the anchor for
    ''' negative angles.
    ''' </summary>
    Private Sub GOSUBYOKOUEMIGI() '横書き上揃え右
        PlacementRow = 2
        PlacementColumn = 3
        EndX = BoxRight - XOffset - TEXIND * INDPOINT * 25.4 / 72
        EndY = BoxBottom + FURITH * 0 + YOffset
        StartX2 = EndX - TLEN * COSKAI
        StartY2 = EndY + TextHeight
        If FigureFlag = 1 Then Exit Sub
        If RotationAngle > 0 Then StartY2 = StartY2 + System.Math.Abs(TLEN * SINKAI)
        If RotationAngle < 0 Then EndY = EndY + System.Math.Abs(TLEN * SINKAI)
    End Sub
    ''' <summary>
    ''' The start is at the left margin and the anchor at the right margin on one Y, so the line
    ''' spans the box. SavedStartY is the start less one TextHeight.
    ''' </summary>
    Private Sub GOSUBYOKOUEKIN() '横書き上揃え均等
        PlacementRow = 5
        PlacementColumn = 0
        StartX2 = BoxLeft + XOffset + TEXIND * INDPOINT * 25.4 / 72
        StartY2 = BoxBottom + YOffset + TextHeight
        EndX = BoxRight - XOffset - TEXIND * INDPOINT * 25.4 / 72
        EndY = StartY2
        If FigureFlag <> 1 Then
            If RotationAngle > 0 Then StartY2 = StartY2 + System.Math.Abs(TLEN * SINKAI)
            If RotationAngle < 0 Then EndY = EndY + System.Math.Abs(TLEN * SINKAI)
        End If
        SavedStartX = StartX2
        SavedStartY = StartY2 - TextHeight
    End Sub

    ''' <summary>
    ''' The anchor is the box's vertical centre, with the start half a height beyond it. Unless
    ''' FigureFlag is 1, both move by TLEN × SINKAI / 2, keeping its sign.
    ''' </summary>
    Private Sub GOSUBYOKONAKAHIDARI() '横書き中揃え左
        PlacementRow = 0
        PlacementColumn = 2
        EndX = BoxLeft + XOffset + TEXIND * INDPOINT * 25.4 / 72
        EndY = (BoxTop + BoxBottom) / 2
        StartX2 = EndX
        StartY2 = EndY + TextHeight / 2
        If FigureFlag = 1 Then Exit Sub
        StartY2 = StartY2 + TLEN * SINKAI / 2
        EndY = EndY + TLEN * SINKAI / 2
    End Sub
    ''' <summary>
    ''' The half-rise TLEN × SINKAI / 2 is applied to the start for every FigureFlag.
    ''' </summary>
    Private Sub GOSUBYOKONAKANAKA() '横書き中揃え中央
        PlacementRow = 1
        PlacementColumn = 2
        EndX = (BoxLeft + BoxRight) / 2
        EndY = (BoxTop + BoxBottom) / 2
        StartX2 = EndX - TLEN * COSKAI / 2
        StartY2 = EndY + TextHeight / 2 + TLEN * SINKAI / 2
    End Sub
    ''' <summary>
    ''' Unless FigureFlag is 1, the start gains and the anchor loses TLEN × SINKAI / 2.
    ''' </summary>
    Private Sub GOSUBYOKONAKAMIGI() '横書き中揃え右
        PlacementRow = 2
        PlacementColumn = 2
        EndX = BoxRight - XOffset - TEXIND * INDPOINT * 25.4 / 72
        EndY = (BoxTop + BoxBottom) / 2
        StartX2 = EndX - TLEN * COSKAI
        StartY2 = EndY + TextHeight / 2
        If FigureFlag = 1 Then Exit Sub
        StartY2 = StartY2 + TLEN * SINKAI / 2
        EndY = EndY - TLEN * SINKAI / 2
    End Sub
    ''' <summary>
    ''' The start and anchor shift only for a nonzero angle; SavedStartY is half a height below the
    ''' start.
    ''' </summary>
    Private Sub GOSUBYOKONAKAKIN() '横書き中揃え均等
        PlacementRow = 5
        PlacementColumn = 0
        StartX2 = BoxLeft + XOffset + TEXIND * INDPOINT * 25.4 / 72
        StartY2 = (BoxTop + BoxBottom) / 2 + TextHeight / 2
        EndX = BoxRight - XOffset - TEXIND * INDPOINT * 25.4 / 72
        EndY = StartY2
        If FigureFlag <> 1 Then
            If RotationAngle <> 0 Then StartY2 = StartY2 + TLEN * SINKAI / 2 : EndY = EndY - TLEN * SINKAI / 2
        End If
        SavedStartX = StartX2
        SavedStartY = StartY2 - TextHeight / 2
    End Sub
    ''' <summary>
    ''' The anchor and start coincide at BoxTop less YOffset. Unless FigureFlag is 1, a negative
    ''' angle subtracts |TLEN × SINKAI| from both.
    ''' </summary>
    Private Sub GOSUBYOKOSITAHIDARI() '横書き下揃え左
        PlacementRow = 0
        PlacementColumn = 1
        EndX = BoxLeft + XOffset + TEXIND * INDPOINT * 25.4 / 72
        EndY = BoxTop - YOffset
        StartX2 = EndX
        StartY2 = EndY
        If FigureFlag = 1 Then Exit Sub
        If RotationAngle < 0 Then EndY = EndY - System.Math.Abs(TLEN * SINKAI) : StartY2 = EndY
    End Sub
    ''' <summary>
    ''' Unless FigureFlag is 1, a negative angle subtracts the full rise from the start, and any
    ''' nonzero angle subtracts half of it from the anchor.
    ''' </summary>
    Private Sub GOSUBYOKOSITANAKA() '横書き下揃え中央
        PlacementRow = 1
        PlacementColumn = 1
        EndX = (BoxLeft + BoxRight) / 2
        EndY = BoxTop - YOffset
        StartX2 = EndX - TLEN * COSKAI / 2
        StartY2 = EndY
        If FigureFlag = 1 Then Exit Sub
        If RotationAngle < 0 Then StartY2 = StartY2 - System.Math.Abs(TLEN * SINKAI)
        If RotationAngle <> 0 Then EndY = EndY - System.Math.Abs(TLEN * SINKAI / 2)
    End Sub
End Class
