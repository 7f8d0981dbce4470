''' <summary>
''' Writes drawing exchange files and scores colour differences. A DXF file is built on fixed file
''' number 2: WriteR12Header creates it and leaves the LTYPE table open, the linetype, layer, style
''' and group writers append records, and DXCOPY closes the tables, copies a prepared entity file
''' through file number 1 and closes both, so it must come last. WriteStepHeader opens file number 3
''' for an ISO 10303-21 file and leaves it in its DATA section. IROBEKUTORUSUB packs a colour's hue
''' and half its chroma into one Short, and IRONOSASUB combines two such values with RGB gaps into
''' one distance.
''' </summary>
Module Module1

    ''' <summary>
    ''' D1 and D2 match IROBEKUTORUSUB's layout: low byte a hue on a 0 to 180 circle or 255 for
    ''' grey, high byte half the chroma. The score grows with the hue gap weighted by combined
    ''' chroma, plus the summed RGB gap.
    ''' </summary>
    Function IRONOSASUB(ByVal R1 As Short, ByVal G1 As Short, ByVal B1 As Short, ByVal D1 As Short, _
                           ByVal R2 As Short, ByVal G2 As Short, ByVal B2 As Short, ByVal D2 As Short)
        Dim t As Single
        Dim rc As Single
        Dim gc As Single
        Dim bc As Single

        ' Each channel gap is scaled to -1..1, so the absolute sum (0 to 3) times 33.33 adds at
        ' most about 100 to the score.
        rc = (R1 - R2) / 255
        gc = (G1 - G2) / 255
        bc = (B1 - B2) / 255

        Dim Z1 As Short
        Dim Z2 As Short

        Dim zA As Short
        Dim zB As Short

        zA = D1 Mod 256
        Z1 = D1 \ 256

        zB = D2 Mod 256
        Z2 = D2 \ 256


        ' Grey against a coloured value has no usable hue gap, so a fixed 50 is taken; two greys
        ' fall through to |255 - 255| = 0.
        If zA = 255 And zB <> 255 Then
            t = 50
            GoTo A1
        End If

        If zA <> 255 And zB = 255 Then
            t = 50
            GoTo A1
        End If

        t = Math.Abs(zA - zB)

        ' Hue runs round a 180-unit circle, so gaps over 90 are measured the short way: 20 against
        ' 170 gives 150, folded to 30.
        If t > 90 Then
            t = 180 - t
        End If

A1:
        ' With Z1 + Z2 = 150, a gap of 30 becomes 30 * 150 / 230.4, about 19.5, so hue differences
        ' count less between weakly coloured values.
        t = t * (Z1 + Z2) / 230.4

        t = t + (Math.Abs(rc) + Math.Abs(gc) + Math.Abs(bc)) * 33.33

        ' CShort rounds to the nearest whole number, halves to even.
        IRONOSASUB = CShort(t)

    End Function

    ''' <summary>
    ''' Creates the .dxf on file number 2 and leaves it open; extents and limits span 0,0 to
    ''' XWIDE*SC, YWIDE*SC, and the linetype scale is SC*5. It stops inside the LTYPE table, whose
    ''' declared entry count is 6, ready for WriteLinetypeTable.
    ''' </summary>
    Sub WriteR12Header(ByRef RDIR As String, ByRef WORKFILE As String, ByRef SHNAME As String, ByRef SC As Single, ByRef XWIDE As Short, ByRef YWIDE As Short)

        FileOpen(2, RDIR & WORKFILE & SHNAME & ".dxf", OpenMode.Output)
        PrintLine(2, 0)
        PrintLine(2, "SECTION") : PrintLine(2, 2) : PrintLine(2, "HEADER")
        PrintLine(2, 9) : PrintLine(2, "$EXTMIN")
        PrintLine(2, 10) : PrintLine(2, 0)
        PrintLine(2, 20) : PrintLine(2, 0)
        PrintLine(2, 9) : PrintLine(2, "$EXTMAX")
        PrintLine(2, 10) : PrintLine(2, XWIDE * SC)
        PrintLine(2, 20) : PrintLine(2, YWIDE * SC)
        PrintLine(2, 9) : PrintLine(2, "$LIMMIN")
        PrintLine(2, 10) : PrintLine(2, 0)
        PrintLine(2, 20) : PrintLine(2, 0)
        PrintLine(2, 9) : PrintLine(2, "$LIMMAX")
        PrintLine(2, 10) : PrintLine(2, XWIDE * SC)
        PrintLine(2, 20) : PrintLine(2, YWIDE * SC)
        PrintLine(2, 9) : PrintLine(2, "$LTSCALE") : PrintLine(2, 40) : PrintLine(2, SC * 5)
        PrintLine(2, 0) : PrintLine(2, "ENDSEC") : PrintLine(2, 0) : PrintLine(2, "SECTION")
        PrintLine(2, 2) : PrintLine(2, "TABLES") : PrintLine(2, 0) : PrintLine(2, "TABLE")
        PrintLine(2, 2) : PrintLine(2, "LTYPE") : PrintLine(2, 70) : PrintLine(2, 6)

    End Sub

    Sub WriteLinetypeTable(ByRef I As Short, ByRef LS As String, ByRef LN As String)

        PrintLine(2, 0) : PrintLine(2, "LTYPE") : PrintLine(2, 2) : PrintLine(2, LS)
        PrintLine(2, 70)

        If I = 1 Then
            PrintLine(2, 64)
        Else
            PrintLine(2, 0)
        End If

        PrintLine(2, 3) : PrintLine(2, LN) : PrintLine(2, 72) : PrintLine(2, 65)

        If I = 1 Then
            PrintLine(2, 73) : PrintLine(2, 0) : PrintLine(2, 40) : PrintLine(2, 0)
        End If

        If I = 2 Then
            PrintLine(2, 73) : PrintLine(2, 2) : PrintLine(2, 40) : PrintLine(2, 0.375)
            PrintLine(2, 49) : PrintLine(2, 0.25) : PrintLine(2, 49) : PrintLine(2, -0.125)
        End If

        If I = 3 Then
            PrintLine(2, 73) : PrintLine(2, 4) : PrintLine(2, 40) : PrintLine(2, 2.5)
            PrintLine(2, 49) : PrintLine(2, 1.875) : PrintLine(2, 49) : PrintLine(2, -0.25)
            PrintLine(2, 49) : PrintLine(2, 0.125) : PrintLine(2, 49) : PrintLine(2, -0.25)
        End If

        If I = 4 Then
            PrintLine(2, 73) : PrintLine(2, 6) : PrintLine(2, 40) : PrintLine(2, 2.5)
            PrintLine(2, 49) : PrintLine(2, 1.5) : PrintLine(2, 49) : PrintLine(2, -0.25)
            PrintLine(2, 49) : PrintLine(2, 0.125) : PrintLine(2, 49) : PrintLine(2, -0.25)
            PrintLine(2, 49) : PrintLine(2, 0.125) : PrintLine(2, 49) : PrintLine(2, -0.25)
        End If


        If I = 5 Then
            PrintLine(2, 73) : PrintLine(2, 2) : PrintLine(2, 40) : PrintLine(2, 0.25)
            PrintLine(2, 49) : PrintLine(2, 0.05) : PrintLine(2, 49) : PrintLine(2, -0.2)
        End If

        If I = 6 Then
            PrintLine(2, 73) : PrintLine(2, 2) : PrintLine(2, 40) : PrintLine(2, 0.75)
            PrintLine(2, 49) : PrintLine(2, 0.5) : PrintLine(2, 49) : PrintLine(2, -0.25)
        End If

        If I = 7 Then
            PrintLine(2, 73) : PrintLine(2, 4) : PrintLine(2, 40) : PrintLine(2, 5)
            PrintLine(2, 49) : PrintLine(2, 3.75) : PrintLine(2, 49) : PrintLine(2, -0.5)
            PrintLine(2, 49) : PrintLine(2, 0.25) : PrintLine(2, 49) : PrintLine(2, -0.5)
        End If

        If I = 8 Then
            PrintLine(2, 73) : PrintLine(2, 6) : PrintLine(2, 40) : PrintLine(2, 5)
            PrintLine(2, 49) : PrintLine(2, 3) : PrintLine(2, 49) : PrintLine(2, -0.5)
            PrintLine(2, 49) : PrintLine(2, 0.25) : PrintLine(2, 49) : PrintLine(2, -0.5)
            PrintLine(2, 49) : PrintLine(2, 0.25) : PrintLine(2, 49) : PrintLine(2, -0.5)
        End If
    End Sub

    ''' <summary>
    ''' Appends one LAYER entry with flags 0, colour 7 and the CONTINUOUS linetype; no table header
    ''' or ENDTAB is written here.
    ''' </summary>
    Sub WriteLayerTable(ByRef LY As String)

        PrintLine(2, 0) : PrintLine(2, "LAYER") : PrintLine(2, 2) : PrintLine(2, LY)
        PrintLine(2, 70) : PrintLine(2, 0) : PrintLine(2, 62) : PrintLine(2, 7)
        PrintLine(2, 6) : PrintLine(2, "CONTINUOUS")
    End Sub

    ''' <summary>
    ''' Appends a STYLE entry named F1 with flags I, fixed and last height 100, width factor 1 and
    ''' no oblique angle; F2 and F3 go in as the font file names.
    ''' </summary>
    Sub WriteTextStyle(ByRef I As Short, ByRef F1 As String, ByRef F2 As String, ByRef F3 As String)

        PrintLine(2, 0) : PrintLine(2, "STYLE") : PrintLine(2, 2) : PrintLine(2, F1)
        PrintLine(2, 70) : PrintLine(2, I) : PrintLine(2, 40) : PrintLine(2, 100)
        PrintLine(2, 41) : PrintLine(2, 1) : PrintLine(2, 42) : PrintLine(2, 100)
        PrintLine(2, 50) : PrintLine(2, 0) : PrintLine(2, 71) : PrintLine(2, 0)
        PrintLine(2, 3) : PrintLine(2, F2) : PrintLine(2, 4) : PrintLine(2, F3)

    End Sub


    ''' <summary>
    ''' Copies every line of the temporary file verbatim into ENTITIES, so it must already hold
    ''' whole group-code/value pairs; an empty file gives an empty section. Both file numbers are
    ''' closed at the end, so no DXF writer can run afterwards.
    ''' </summary>
    Sub DXCOPY(ByRef RDIR As String, ByRef DXFTMP As String)

        Dim DStrString As String

        PrintLine(2, 0) : PrintLine(2, "ENDTAB")
        PrintLine(2, 0) : PrintLine(2, "ENDSEC")
        PrintLine(2, 0) : PrintLine(2, "SECTION")
        PrintLine(2, 2) : PrintLine(2, "ENTITIES")
        ' File number 1 must be free here, since FileOpen fails on a number already in use.
        FileOpen(1, RDIR & DXFTMP, OpenMode.Input)
Top:

        If EOF(1) Then GoTo Bottom
        DStrString = LineInput(1)
        PrintLine(2, DStrString)

        GoTo Top

Bottom:

        PrintLine(2, 0) : PrintLine(2, "ENDSEC") : PrintLine(2, 0) : PrintLine(2, "EOF")
        FileClose(2) : FileClose(1)

    End Sub

    ''' <summary>
    ''' Creates the .sfc on file number 3 and leaves it open after DATA; the FILE_NAME timestamp
    ''' joins DateString and TimeString with a T.
    ''' </summary>
    Sub WriteStepHeader(ByRef RDIR As String, ByRef WORKFILE As String, ByRef SHNAME As String, ByRef HOUZIN As Short)

        FileOpen(3, RDIR & WORKFILE & SHNAME & ".sfc", OpenMode.Output)
        PrintLine(3, "ISO-10303-21;")
        PrintLine(3, "HEADER;")
        PrintLine(3, "FILE_DESCRIPTION(('SCADEC level1 feature_mode'),")
        PrintLine(3, "        '2;1');")
        PrintLine(3, "FILE_NAME('" & WORKFILE & SHNAME & ".sfc',")
        PrintLine(3, "        '" & DateString & "T" & TimeString & "',")
        PrintLine(3, "        (''),")
        PrintLine(3, "        (''),")
        PrintLine(3, "        '',")
        PrintLine(3, "        'CYMEZA',")
        PrintLine(3, "        '');")
        PrintLine(3, "FILE_SCHEMA(('ASSOCIATIVE_DRAUGHTING'));")
        PrintLine(3, "ENDSEC;")
        PrintLine(3, "DATA;")

    End Sub

    ''' <summary>
    ''' Returns a fixed 12-character text, sign included. For -1.5, Str gives "-1.5", the sign is
    ''' dropped, zeros are added, the sign returns and the cut leaves -1.500000000; 0.25 goes from "
    ''' .25" to 0.2500000000.
    ''' </summary>
    Function FormatReal(ByRef BAI As Single) As String

        Dim RETSTR As String

        RETSTR = Str(BAI)

        ' A value Str shows with a run of 9s is rounded half up to four decimals, so 2.99999
        ' becomes 3; values of 0.1 or less are left alone.
        If InStr(RETSTR, "9999") > 0 And Math.Abs(BAI) > 0.1 Then RETSTR = Str(Int(BAI * 10000! + 0.5) / 10000)
        ' Drops Str's first character, the leading space or minus sign; the sign is restored later
        ' from BAI.
        RETSTR = Mid(RETSTR, 2, Len(RETSTR) - 1)
        ' Exponent form is rewritten as plain decimals of the magnitude, up to 13 places.
        If InStr(RETSTR, "E-") > 0 Then RETSTR = Format(Math.Abs(BAI), "0.#############")

        If InStr(RETSTR, ".") = 0 Then
            RETSTR = RETSTR & ".0000000000"
        ElseIf InStr(RETSTR, ".") = 1 Then
            RETSTR = "0" & RETSTR & "0000000000"
        Else
            RETSTR = RETSTR & "000000000000"
        End If

        If BAI < 0 Then RETSTR = "-" & RETSTR
        If Len(RETSTR) > 12 Then RETSTR = Mid(RETSTR, 1, 12)

        FormatReal = RETSTR

    End Function

    ''' <summary>
    ''' Str puts a space before non-negative numbers; removing it gives "5" for 5, while -5 stays
    ''' "-5".
    ''' </summary>
    Function SEITXT(ByRef SEI As Short) As String

        Dim RETSTR As String

        RETSTR = Str(SEI)

        If SEI >= 0 Then RETSTR = Right(RETSTR, Len(RETSTR) - 1)

        SEITXT = RETSTR

    End Function

    ''' <summary>
    ''' For non-negatives Str's leading space is overwritten by the opening quote, so 12 gives '12'
    ''' and -3 gives '-3'.
    ''' </summary>
    Function FormatQuotedInteger(ByRef SEI As Short) As String

        Dim RETSTR As String

        RETSTR = Str(SEI)

        If SEI < 0 Then
            RETSTR = "'" & RETSTR
        Else
            Mid(RETSTR, 1, 1) = "'"
        End If

        FormatQuotedInteger = RETSTR & "'"

    End Function

    ''' <summary>
    ''' Writes the pair to file 2 through WriteGroupString; the 9999 rounding is the same as
    ''' FormatReal's.
    ''' </summary>
    Sub WriteGroupReal(ByRef G As Short, ByRef BAI As Single)

        Dim BAISTR As String

        BAISTR = Str(BAI)

        If InStr(BAISTR, "9999") > 0 And Math.Abs(BAI) > 0.1 Then BAISTR = Str(Int(BAI * 10000! + 0.5) / 10000)
        ' Exponent form becomes at most six decimals, so 1E-07 is written as 0. Unlike
        ' FormatReal, the sign and Str's leading space are kept.
        If InStr(BAISTR, "E-") > 0 Then BAISTR = Format(BAI, "0.######")
        WriteGroupString(G, BAISTR)

    End Sub

    Sub WriteGroupInteger(ByRef G As Short, ByRef SEI As Short)

        PrintLine(2, G) : PrintLine(2, SEI)

    End Sub
    Sub WriteGroupString(ByRef G As Short, ByRef S As String)

        PrintLine(2, G) : PrintLine(2, S)

    End Sub

    ''' <summary>
    ''' Snaps SEI to one of 17 values with thresholds between neighbours: 10 becomes 13, 35 becomes
    ''' 40, 170 and up become 200, and anything under 8, negatives included, becomes 5. SEI is
    ''' ByRef, so the caller's variable changes too.
    ''' </summary>
    Sub WriteLineweight(ByRef G As Short, ByRef SEI As Short)

        If SEI < 8 Then
            SEI = 5
        ElseIf SEI < 12 Then
            SEI = 13
        ElseIf SEI < 17 Then
            SEI = 15
        ElseIf SEI < 23 Then
            SEI = 20
        ElseIf SEI < 28 Then
            SEI = 25
        ElseIf SEI < 33 Then
            SEI = 30
        ElseIf SEI < 45 Then
            SEI = 40
        ElseIf SEI < 55 Then
            SEI = 50
        ElseIf SEI < 65 Then
            SEI = 60
        ElseIf SEI < 75 Then
            SEI = 70
        ElseIf SEI < 85 Then
            SEI = 80
        ElseIf SEI < 95 Then
            SEI = 90
        ElseIf SEI < 110 Then
            SEI = 100
        ElseIf SEI < 130 Then
            SEI = 120
        ElseIf SEI < 150 Then
            SEI = 140
        ElseIf SEI < 170 Then
            SEI = 158
        Else
            SEI = 200
        End If

        WriteGroupInteger(G, SEI)

    End Sub

    ''' <summary>
    ''' Low byte is a hue from 0 to 180, with yellow 30, green 60, cyan 90, blue 120 and pure red
    ''' 180; high byte is half the max-min spread. For 200,100,0 the hue is 60/300*100 = 20 and the
    ''' spread gives 100, so 20 + 100*256 = 25620.
    ''' </summary>
    Function IROBEKUTORUSUB(ByVal R3 As Integer, ByVal G3 As Integer, ByVal B3 As Integer)

        Dim hh As Single
        Dim MIN As Integer
        Dim MAX As Integer

        ' Greys have no hue, so 255 marks them and the chroma byte stays 0.
        If R3 = G3 And G3 = B3 Then
            hh = 255
            GoTo BOTTOMA
        End If

        MIN = R3
        If MIN > G3 Then MIN = G3
        If MIN > B3 Then MIN = B3

        MAX = R3
        If MAX < G3 Then MAX = G3
        If MAX < B3 Then MAX = B3

        ' After subtracting the minimum at least one channel is 0, so three branches cover every
        ' colour, and since max exceeds min no divisor is 0.
        R3 = R3 - MIN
        G3 = G3 - MIN
        B3 = B3 - MIN

        If R3 > 0 Then
            If G3 > 0 Then
                hh = (60 / (R3 + G3)) * G3
            Else
                hh = (60 / (R3 + B3)) * R3 + 120
            End If
        Else
            hh = (60 / (G3 + B3)) * B3 + 60
        End If

        ' The largest spread, 255, gives 127*256 + 180 = 32692, which still fits a Short.
        hh = hh + Int((MAX - MIN) / 2) * 256
BOTTOMA:

        IROBEKUTORUSUB = CShort(hh)

    End Function

End Module
