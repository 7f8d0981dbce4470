' Converts one shape of a host automation object model into polyline output by choosing a routine
' from the shape's AutoShapeType and its name prefix, checked in English and Japanese. Each
' routine fills the shared PointsX/PointsY arrays, PointCount, _closedFlag and NURIC, then hands
' them to GOSUBPOLY2 or GOSUBPOLYHENOUT. CodeText carries an eight-character code plus an optional
' label, and flips reorder it after the routine has set it. Node coordinates arrive in points and
' are stored in millimetres. Shapes that can't be read, or that exceed the figure limit, get a
' placeholder box with two diagonals.
Partial Friend Class TextLayoutForm
    Inherits Form

    ''' <summary>
    ''' Handles the current shape. The type-number tests run first, then the name-prefix tests, and
    ''' GOSUB97 catches everything else.
    ''' </summary>
    Private Sub OBJBUN()
        PointCount = 0
        If LineWeightIndex = 0 And NURILC = 0 Then DxfColor = -1
        '環境依存　角度を数値に直す
        SinRotation = Math.Sin((360 - _rotation) * Math.PI / 180.0)
        ' Both values use 360 minus the rotation, which negates the angle: a rotation of 30 gives
        ' sin(330°) = -0.5.
        CosRotation = Math.Cos((360 - _rotation) * Math.PI / 180.0)
        ' Default code for branches that don't set their own. Its first eight characters are four
        ' two-character groups that the ReorderCode routines swap.
        CodeText = "05050505"
        NURIC = NURILC
        If NURILC > 0 Then
            ' The transparency is doubled, so 0.25 becomes 0.5.
            ONURI = _shape.Fill.Transparency * 2   '塗りの透過性　2倍にする
        End If
        FigureCount += 1
        ' FigureCount counts every shape seen. When RENKA is 0, any shape past FREEY gets the
        ' placeholder, which GOSUBNONO labels as over the limit.
        If RENKA = 0 And FigureCount > FREEY Then
            GOSUBNONO()
        Else
            OBJTYPE = _shape.AutoShapeType
            If OBJTYPE = 9 Then
                GOSUBELCIR()
                CodeText = "15151515"
            ElseIf OBJTYPE = 25 Then
                GOSUBELARC()
                CodeText = "05252505"
            ElseIf OBJTYPE = 1 Then
                CharAdvance = 0 : DrawTextBox()
                CodeText = "00000000"
            ElseIf Strings.Left(OBJ, 4) = "Line" And OBJTYPE = -2 Then
                GOSUBLIN()
            ElseIf (Strings.Left(OBJ, 2) = "線 " Or Strings.Left(OBJ, 2) = "矢印") And OBJTYPE = -2 Then
                GOSUBLIN()
            ElseIf Strings.Left(OBJ, 10) = "Straight C" Then
                GOSUBLIN()
            ElseIf Strings.Left(OBJ, 3) = "Arc" Then
                GOSUBMITAIOUENKO()
            ElseIf Strings.Left(OBJ, 2) = "円弧" Then
                GOSUBMITAIOUENKO()
            ElseIf Strings.Left(OBJ, 4) = "Pict" Then
                LineWriteMode = 1 : CharAdvance = 0 : GOSUBBOXC()
            ElseIf Strings.Left(OBJ, 4) = "Free" Then
                GOSUBFREEFO()
            ElseIf Strings.Left(OBJ, 4) = "フリーフ" Then
                GOSUBFREEFO()
            Else
                ' The connector type is read under On Error Resume Next, so a shape without
                ' connector data leaves LLTYPE at 0.
                If OBJTYPE = -2 Then
                    LLTYPE = 0
                    On Error Resume Next
                    LLTYPE = _shape.ConnectorFormat.Type
                    On Error GoTo 0
                End If
                GOSUB97()
            End If
        End If
        ' Flips run last, so they reorder whichever code the branch set, and the label tail is
        ' kept unchanged.
        If FlipVertical <> 0 Then ReorderCodeVertical()
        If FlipHorizontal <> 0 Then ReorderCodeHorizontal()

    End Sub

    Private Sub GOSUBFREEFO()
        ' Reading Nodes can throw. Such shapes fall through to the placeholder.
        Try
            CurrentIndex = _shape.Nodes.Count     '環境依存
        Catch
            GoTo Nono
        End Try
        ' Starting at -1 puts the first node at index 0. Each coordinate is points / 72 × 25.4, so
        ' 72 points become 25.4 mm.
        PointCount = -1
        LLTYPE = 0
        Dim oNode As Object
        For Each oNode In _shape.Nodes '環境依存
            PointCount += 1
            PointsX(PointCount) = oNode.Points(1, 1) / 72 * 25.4
            PointsY(PointCount) = oNode.Points(1, 2) / 72 * 25.4
            SegmentTypes(PointCount) = oNode.SegmentType
            LLTYPE += SegmentTypes(PointCount)
            ' Leaves after index 1000 is written. The closing step below may write index 1001, so
            ' the arrays need room for that.
            If PointCount > 999 Then GoTo FREEFO0
        Next
        ' The last node already equals the first, so the path is closed and the closing tests are
        ' skipped.
        If PointsX(PointCount) = PointsX(0) And PointsY(PointCount) = PointsY(0) Then GoTo FREEFO1
        ' When the loop exits early to FREEFO0, CurrentIndex still holds Nodes.Count rather than
        ' the connection-site count.
        CurrentIndex = _shape.ConnectionSiteCount
FREEFO0:
        ' Each test below closes the path by appending a copy of point 0. Example: 8 nodes, LLTYPE
        ' 8 and CurrentIndex 4 gives 8 Mod 4 = 0, so the path is closed.
        If CurrentIndex > 0 Then
            If _shape.Nodes.Count = LLTYPE And (LLTYPE Mod CurrentIndex) = 0 Then
                PointCount += 1
                PointsX(PointCount) = PointsX(0)
                PointsY(PointCount) = PointsY(0)
                GoTo FREEFO1
            End If
        End If
        If _shape.Nodes.Count > 3 And PointsX(0) = PointsX(1) And PointsY(0) = PointsY(1) And CurrentIndex = 0 Then
            PointCount += 1
            PointsX(PointCount) = PointsX(0)
            PointsY(PointCount) = PointsY(0)
        ElseIf _shape.ConnectionSiteCount = _shape.Nodes.Count * 2 Or CurrentIndex * 2 = _shape.Nodes.Count Then
            PointCount += 1
            PointsX(PointCount) = PointsX(0)
            PointsY(PointCount) = PointsY(0)
        ElseIf _shape.ConnectionSiteCount > PointCount + 1 - LLTYPE / 2 Then
            PointCount += 1
            PointsX(PointCount) = PointsX(0)
            PointsY(PointCount) = PointsY(0)
        End If
FREEFO1:
        BeginArrowStyle = _shape.Line.BeginArrowheadStyle '環境依存
        YASTYE = _shape.Line.EndArrowheadStyle
        If BeginArrowStyle > 1 Then
            BeginArrowLength = _shape.Line.BeginArrowheadLength
            BeginArrowWidth = _shape.Line.BeginArrowheadWidth
        End If
        If YASTYE > 1 Then
            YALE = _shape.Line.EndArrowheadLength
            EndArrowWidth = _shape.Line.EndArrowheadWidth
        End If
        oNode = Nothing
        If LLTYPE = 0 Then GoTo FREEFO2 '曲線が含まれていないフリーフォーム
        CodeText = "00000000曲線付フリーフォームの座標を折線で表現"
FREEFO2:
        ' With fewer than three points there is no area, so fill is turned off.
        If PointCount < 2 Then NURIC = 0
        ' A closed path is emitted once, keeping its fill.
        If PointsX(PointCount) = PointsX(0) And PointsY(PointCount) = PointsY(0) Then _closedFlag = 1 : GOSUBPOLY2() : GoTo FREEFO3
        ' An open path draws its outline only when LineWeightIndex > 0. A requested fill then runs
        ' a second pass over a closed copy with DxfColor -1 and weight 0, and the saved values are
        ' restored afterwards.
        NURIC = 0 : _closedFlag = 0
        SavedSegmentWeight = LineWeightIndex : SavedDxWeight = DxWeight
        If LineWeightIndex > 0 Then GOSUBPOLY2()
        If NURILC > 0 And NURISW > 0 And PointCount > 1 Then '端点結合無し
            _closedFlag = 1 : NURIC = NURILC : PointCount = PointCount + 1 : PointsX(PointCount) = PointsX(0) : PointsY(PointCount) = PointsY(0)
            SavedDxfColor = DxfColor : DxfColor = -1 : LineWeightIndex = 0
            GOSUBPOLY2()
            DxfColor = SavedDxfColor : _closedFlag = 0 : NURIC = 0
        End If
        LineWeightIndex = SavedSegmentWeight : DxWeight = SavedDxWeight

FREEFO3:
        Exit Sub

Nono:
        GOSUBNONO()
    End Sub
    Private Sub GOSUBMITAIOUENKO()
        CurrentFont = STANFONT
        FONTSIZ = 4 : GOSUBTSIZE()
        MAINTH = TextHeight
        RotationAngle = 0
        MAINCOL = 1
        TATE = 0 : AlignY = 1 : AlignX = 1 : StrikeFlag = 1 : TXTUND = 0
        Try
            CurrentIndex = _shape.Nodes.Count     '環境依存
        Catch
            GoTo Nono
        End Try

        If CurrentIndex = 0 Then
            GOSUBNONO() : Exit Sub
        End If
        PointCount = -1
        LLTYPE = 0
        For Each oNode In _shape.Nodes         '環境依存
            PointCount += 1
            Try
                ' Rounding to 0.01 mm lets nearly equal neighbours compare equal, so the next test
                ' drops them.
                PointsX(PointCount) = Math.Round(oNode.Points(1, 1) / 72 * 25.4, 2)
                PointsY(PointCount) = Math.Round(oNode.Points(1, 2) / 72 * 25.4, 2)
                SegmentTypes(PointCount) = oNode.SegmentType
                LLTYPE += SegmentTypes(PointCount)
            Catch
                GoTo Nono
            End Try
            If PointCount > 0 Then
                ' A point equal to its predecessor is overwritten by stepping back. From the fifth
                ' point on, a return to point 0 ends the loop and drops that point.
                If PointsX(PointCount) = PointsX(PointCount - 1) And PointsY(PointCount) = PointsY(PointCount - 1) Then
                    PointCount -= 1
                ElseIf PointCount > 3 Then
                    If PointsX(PointCount) = PointsX(0) And PointsY(PointCount) = PointsY(0) Then PointCount -= 1 : GoTo MSHITAX
                End If
            End If
            If PointCount > 999 Then GoTo MSHITAX
        Next
        ' Reached only after the full loop, which closes the path explicitly. The MSHITAX jump
        ' skips this.
        PointCount = PointCount + 1
        PointsX(PointCount) = PointsX(0) : PointsY(PointCount) = PointsY(0)
MSHITAX:
        _closedFlag = 0
        If Strings.Left(OBJ, 3) = "Arc" Or Strings.Left(OBJ, 2) = "円弧" Then
            CodeText = "00000000異バージョン円弧の近似折線"
        Else
            ' Slot PointCount + 1 still holds the point dropped at the return to point 0, so that
            ' point is taken back in.
            If PointsX(PointCount + 1) = PointsX(0) And PointsY(PointCount + 1) = PointsY(0) Then PointCount += 1 : _closedFlag = 1
            CodeText = "00000000異バージョンオートシェイプの近似折線"
        End If
        NURIC = 0 : _closedFlag = 0
        SavedSegmentWeight = LineWeightIndex : SavedDxWeight = DxWeight
        ' Unlike free-forms, the outline is always emitted here. The fill pass needs more than two
        ' points.
        GOSUBPOLY2()
        If NURILC > 0 And NURISW > 0 And PointCount > 2 Then '端点結合無し
            _closedFlag = 1 : NURIC = NURILC : PointCount = PointCount + 1 : PointsX(PointCount) = PointsX(0) : PointsY(PointCount) = PointsY(0)
            SavedDxfColor = DxfColor : DxfColor = -1 : LineWeightIndex = 0
            GOSUBPOLY2()
            DxfColor = SavedDxfColor : _closedFlag = 0 : NURIC = 0
        End If
        LineWeightIndex = SavedSegmentWeight : DxWeight = SavedDxWeight

        Exit Sub

Nono:
        GOSUBNONO()
    End Sub
    ''' <summary>
    ''' Placeholder: a frame over the unit square 0..1, then the diagonals (0,0)–(1,1) and
    ''' (1,0)–(0,1). The over-limit label replaces both earlier labels.
    ''' </summary>
    Private Sub GOSUBNONO()
        NURIC = 0 : LineWeightIndex = 1 : DxWeight = 25 : LineWriteMode = 1 : CharAdvance = 0
        GOSUBBOXC()
        CodeText = "00000000未対応図形　" & OBJ
        If Strings.Left(OBJ, 3) = "Arc" Or Strings.Left(OBJ, 2) = "円弧" Then
            CodeText = "00000000異バージョンのエクセル円弧　" & OBJ
        End If
        If RENKA = 0 And FigureCount > FREEY Then CodeText = "00000000最大図形数超え"
        _closedFlag = 0 : PointCount = 1
        PointsX(0) = 0 : PointsY(0) = 0
        PointsX(1) = 1 : PointsY(1) = 1
        GOSUBPOLYHENOUT()
        _closedFlag = 0 : PointCount = 1
        PointsX(0) = 1 : PointsY(0) = 0
        PointsX(1) = 0 : PointsY(1) = 1
        GOSUBPOLYHENOUT()

    End Sub
    ''' <summary>
    ''' Same placeholder as GOSUBNONO, but it keeps the current weight and write mode when they are
    ''' nonzero, and it has no arc or limit label.
    ''' </summary>
    Private Sub GOSUB97()
        NURIC = 0 : If LineWeightIndex = 0 Then LineWeightIndex = 1
        If LineWriteMode = 0 Then LineWriteMode = 1
        CharAdvance = 0
        GOSUBBOXC()
        CodeText = "00000000未対応図形　" & OBJ
        _closedFlag = 0 : PointCount = 1
        PointsX(0) = 0 : PointsY(0) = 0
        PointsX(1) = 1 : PointsY(1) = 1
        GOSUBPOLYHENOUT()
        _closedFlag = 0 : PointCount = 1
        PointsX(0) = 1 : PointsY(0) = 0
        PointsX(1) = 0 : PointsY(1) = 1
        GOSUBPOLYHENOUT()

    End Sub

    ''' <summary>
    ''' Pulls the longer axis toward the centre 0.5. With AspectX 2, AspectY 4 and ShapeX1 0.2, X1
    ''' becomes 0.5 − 0.3 × 0.5 = 0.35 and ShapeX2 is halved.
    ''' </summary>
    Private Sub ScaleToAspect()
        If AspectX < AspectY Then
            ShapeX1 = 0.5 - (0.5 - ShapeX1) * AspectX / AspectY
            ShapeX2 = ShapeX2 * AspectX / AspectY
        End If
        If AspectY < AspectX Then
            ShapeY1 = 0.5 - (0.5 - ShapeY1) * AspectY / AspectX
            ShapeY2 = ShapeY2 * AspectY / AspectX
        End If
    End Sub
    Private Sub DrawTextBox()
        ' Nothing is drawn when LineVisible is 0.
        If LineVisible = 0 Then Exit Sub
        If LineVisible = 0 Then StyleType = 0 : Weight = 0 : LineWeightIndex = 0
        ' The corners are (0,1), (c,0), (1,0) and (1−c,1) with c = CharAdvance. A c of 0 gives a
        ' rectangle, and any other value shears it into a parallelogram.
        _closedFlag = 1 : PointCount = 4
        PointsX(0) = 0 : PointsY(0) = 1
        PointsX(1) = CharAdvance : PointsY(1) = 0
        PointsX(2) = 1 : PointsY(2) = 0
        PointsX(3) = 1 - CharAdvance : PointsY(3) = 1
        GOSUBPOLYHENOUT()

    End Sub
    ''' <summary>
    ''' The same quadrilateral as DrawTextBox, emitted without the visibility check.
    ''' </summary>
    Private Sub GOSUBBOXC()
        _closedFlag = 1 : PointCount = 4
        PointsX(0) = 0 : PointsY(0) = 1
        PointsX(1) = CharAdvance : PointsY(1) = 0
        PointsX(2) = 1 : PointsY(2) = 0
        PointsX(3) = 1 - CharAdvance : PointsY(3) = 1
        GOSUBPOLYHENOUT()

    End Sub

    ''' <summary>
    ''' Swaps the first two groups, so "05252505" becomes "25052505". CodeText must hold at least
    ''' eight characters.
    ''' </summary>
    Private Sub ReorderCodeHorizontal()
        CodeText = Mid$(CodeText, 3, 2) & Mid$(CodeText, 1, 2) _
        & Mid$(CodeText, 5, 4) & Strings.Right(CodeText, Len(CodeText) - 8)

    End Sub
    ''' <summary>
    ''' Swaps the third and fourth groups, so "05252505" becomes "05250525".
    ''' </summary>
    Private Sub ReorderCodeVertical()
        CodeText = Mid$(CodeText, 1, 4) & Mid$(CodeText, 7, 2) _
        & Mid$(CodeText, 5, 2) & Strings.Right(CodeText, Len(CodeText) - 8)

    End Sub
    ''' <summary>
    ''' Toggles between -1 and 0. Any other value, such as 1, becomes -1.
    ''' </summary>
    Private Sub GOSUBFURAGUV()
        If FlipVertical = -1 Then FlipVertical = 0 Else FlipVertical = -1

    End Sub
    Private Sub ToggleFlipHorizontal()
        If FlipHorizontal = -1 Then FlipHorizontal = 0 Else FlipHorizontal = -1

    End Sub

    ''' <summary>
    ''' A full 360° sweep. All four shape values are 0.5, because ShapeY2 copies ShapeX2 after it is
    ''' set.
    ''' </summary>
    Private Sub GOSUBELCIR()
        _arcStartAngle = 0 : _arcEndAngle = 360 : _arcSweep = 360
        ShapeX1 = 0.5 : ShapeY1 = 0.5 : ShapeX2 = 0.5 : ShapeY2 = ShapeX2
        GOSUBARCMIRA()

    End Sub
    ''' <summary>
    ''' Sets the angles from 90 to 0 and both ARCS factors to 2 before calling GOSUBEL2007.
    ''' </summary>
    Private Sub GOSUBELARC2007()
        _arcStartAngle = 90 : _arcEndAngle = 0
        ARCSX = 2 : ARCSY = 2
        GOSUBEL2007()
    End Sub


End Class
