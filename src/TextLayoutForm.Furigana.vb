' Splits TEXA into alternating runs of kanji and other characters, then lines the reading in
' FURISOU up against them so that each kanji run gets its own reading span. Runs are stored in
' FURIS(10 + k), with even k for non-kanji runs and odd k for kanji runs. Their reading spans go
' in FURINO(0/1, 10 + k). Results end up in FURIS(1..FURINN), and FURINN = 0 means no alignment
' was found.
Partial Friend Class TextLayoutForm
    Inherits System.Windows.Forms.Form
    Private Sub GOSUBFURIGANA()
        ' FURIS(9) is an empty run before the first one, so the index CurrentIndex - 1 + 10 is
        ' valid when k = 0.
        FURIS(9) = ""
        FURIS(10) = ""
        FURIS(11) = ""
        CurrentLine = Mid(TEXA, 1, 1)
        ' If the text starts with a character found in the reading, the first run is non-kanji (k
        ' = 0). Otherwise counting starts at 1 and FURIS(10) stays empty.
        If InStr(FURISOU, CurrentLine) > 0 Then InnerIndex = 0 Else InnerIndex = 1
        For CurrentIndex = 1 To Len(TEXA)
            CurrentLine = Mid(TEXA, CurrentIndex, 1)
            ' A character counts as kanji when its Asc code lies between those of 亜 and 熙. A
            ' change of kind moves k on to the next run of the right parity.
            If Asc("亜") <= Asc(CurrentLine) And Asc(CurrentLine) <= Asc("熙") Then
                If InnerIndex Mod 2 = 0 Then InnerIndex = InnerIndex + 1 : FURIS(InnerIndex + 10) = ""
            Else
                If InnerIndex Mod 2 = 1 Then InnerIndex = InnerIndex + 1 : FURIS(InnerIndex + 10) = ""
            End If
            FURIS(InnerIndex + 10) = FURIS(InnerIndex + 10) & CurrentLine
        Next CurrentIndex
        _searchPosition = Len(FURIS(9)) + 1 : FURINO(0, 10) = 0 : FURINO(1, 10) = 0
        ' Each non-kanji run is searched for in order, after skipping at least one reading
        ' character for each kanji in the run before it. Example: for TEXA 食べる and FURISOU たべる, べる
        ' is searched for from position 2 and found at 2..3.
        For CurrentIndex = 0 To (Int(InnerIndex / 2) * 2) Step 2
            CurrentLine = StrConv(StrConv(FURIS(CurrentIndex + 10), vbWide), FURITYPE)
            _searchPosition = _searchPosition + Len(FURIS(CurrentIndex - 1 + 10))
            If CurrentLine = "" Then GoTo 1000
            Call GOSUBHAHACHECK()
            _matchPosition = InStr(_searchPosition, FURISOU, CurrentLine)
            ' A non-kanji run that is missing from the reading ends the alignment with FURINN = 0.
            If _matchPosition < 1 Then FURINN = 0 : Exit Sub
            FURINO(0, CurrentIndex + 10) = _matchPosition
            FURINO(1, CurrentIndex + 10) = _matchPosition + Len(CurrentLine) - 1
            _searchPosition = _matchPosition + Len(CurrentLine)
1000:   Next CurrentIndex
        ' Kanji runs take the reading between the neighbouring matches, and a final kanji run
        ' extends to the end of FURISOU. In the example, 食 gets 1..1, which is た.
        For CurrentIndex = 1 To Int(InnerIndex / 2 + 0.5) * 2 - 1 Step 2
            If CurrentIndex = 0 Then FURINO(0, CurrentIndex + 10) = 1 Else FURINO(0, CurrentIndex + 10) = FURINO(1, CurrentIndex - 1 + 10) + 1
            If CurrentIndex = InnerIndex Then FURINO(1, CurrentIndex + 10) = Len(FURISOU) Else FURINO(1, CurrentIndex + 10) = FURINO(0, CurrentIndex + 1 + 10) - 1
        Next CurrentIndex
10:     FURINN = 0 : _matchPosition = 0
        For CurrentIndex = 0 To InnerIndex
            _matchPosition = _matchPosition + Len(FURIS(CurrentIndex + 10))
            If CurrentIndex Mod 2 = 0 Then GoTo 2500
            If FURIS(CurrentIndex + 10) = "" Then GoTo 2500
            CurrentLine = Mid(FURISOU, FURINO(0, CurrentIndex + 10), FURINO(1, CurrentIndex + 10) - FURINO(0, CurrentIndex + 10) + 1)
            If CurrentLine = "" Then GoTo 2500
            CurrentChar = Strings.Left(CurrentLine, 1)
            ' If a kanji run's reading starts with the run's own first character, that character
            ' moves to the preceding run and both spans shift by one. The check at the end of the
            ' run moves a matching last character to the next run in the same way.
            If CurrentChar = Strings.Left(FURIS(CurrentIndex + 10), 1) Then
                FURIS(CurrentIndex + 9) = FURIS(CurrentIndex + 9) & CurrentChar
                FURIS(CurrentIndex + 10) = Strings.Right(FURIS(CurrentIndex + 10), Len(FURIS(CurrentIndex + 10)) - 1)
                FURINO(0, CurrentIndex + 10) = FURINO(0, CurrentIndex + 10) + 1
                FURINO(1, CurrentIndex + 9) = FURINO(1, CurrentIndex + 9) + 1
                GoTo 10
            End If
            CurrentChar = Strings.Right(CurrentLine, 1)
            If CurrentChar = Strings.Right(FURIS(CurrentIndex + 10), 1) Then
                FURIS(CurrentIndex + 10) = Strings.Left(FURIS(CurrentIndex + 10), Len(FURIS(CurrentIndex + 10)) - 1)
                FURIS(CurrentIndex + 11) = CurrentChar & FURIS(CurrentIndex + 11)
                FURINO(1, CurrentIndex + 10) = FURINO(1, CurrentIndex + 10) - 1
                FURINO(0, CurrentIndex + 11) = FURINO(0, CurrentIndex + 11) - 1
                GoTo 10
            End If
            ' Otherwise the span is kept. Its text comes from FURIALL at the FURISOU positions,
            ' and FURINO(0/1, FURINN) holds the kanji run's first and last positions in TEXA.
            FURINN = FURINN + 1
            FURIS(FURINN) = Mid(FURIALL, FURINO(0, CurrentIndex + 10), FURINO(1, CurrentIndex + 10) - FURINO(0, CurrentIndex + 10) + 1)
            FURINO(0, FURINN) = _matchPosition - Len(FURIS(CurrentIndex + 10)) + 1
            FURINO(1, FURINN) = _matchPosition
2500:   Next CurrentIndex
    End Sub
    Private Sub GOSUBHAHACHECK()
        ' When a は/ハ run follows a run that starts with 母, and the reading at the search point
        ' begins with a doubled は or ハ, the search skips one more character. For example, in 母は
        ' read ははは, は is matched at 3, not 2.
        If InStr("はハ", Strings.Left(CurrentLine, 1)) > 0 And Strings.Left(FURIS(CurrentIndex - 1 + 10), 1) = "母" And _
            InStr("ははハハ", Mid(FURISOU, _searchPosition, 2)) > 0 Then _searchPosition = _searchPosition + 1
    End Sub
End Class
