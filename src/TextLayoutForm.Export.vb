' Writes drawing geometry as DXF group codes and SXF feature records, each output gated by
' DxfOutputEnabled and SxfOutputEnabled. The shape routines ending in OUT choose, per call,
' between a native entity and a polyline held in the shared PointsX/PointsY arrays with PointCount
' and _closedFlag. The writers read form fields rather than parameters, so callers must set the
' coordinate, GroupCode and buffer fields before each call. Every coordinate is written as
' (OriginX + x) * Scale and (YWIDE - OriginY - y) * Scale.
Partial Friend Class TextLayoutForm
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' With RENKA = 1 all the points go out as one polyline; otherwise each pair of neighbouring
	''' points that differ becomes a separate line.
	''' </summary>
	Private Sub GOSUBPOLYOUT()
		If RENKA = 1 Then
			' DxfColor holds the colour code set by the last entity header written.
			If DxfOutputEnabled = 1 And DxfColor > -1 Then GOSUBDXPOLY()
			If SxfOutputEnabled = 1 Then GOSUBSXPOLY()
		Else
			' Closing copies point 0 into slot PointCount. A triangle in slots 0 to 2 with
			' PointCount 3 therefore yields segments 0-1, 1-2 and 2-0.
			If _closedFlag = 1 Then
				PointsX(PointCount) = PointsX(0)
				PointsY(PointCount) = PointsY(0)
			End If
			For CurrentIndex = 0 To PointCount - 1
				If PointsX(CurrentIndex) <> PointsX(CurrentIndex + 1) Or PointsY(CurrentIndex) <> PointsY(CurrentIndex + 1) Then
					StartX2 = PointsX(CurrentIndex)
					EndX = PointsX(CurrentIndex + 1)
					StartY2 = PointsY(CurrentIndex)
					EndY = PointsY(CurrentIndex + 1)
					If DxfOutputEnabled = 1 Then GOSUBDXLINE()
					If SxfOutputEnabled = 1 Then GOSUBSXLINE()
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' A zero radius writes nothing. While FREEC is 0 a native circle is written and FREEC becomes
	''' 1; after that, circles are written as a closed 32-segment polyline.
	''' </summary>
	Private Sub GOSUBCIROUT()
		If ARCR = 0 Then Exit Sub
		If FREEC = 0 Then
			FREEC = 1
			If DxfOutputEnabled = 1 Then EmitDxfCircle()
			If SxfOutputEnabled = 1 Then EmitSxfCircle()
		Else
			' Slot 32 sits at start + 360 degrees, so it repeats slot 0. Y is subtracted because
			' points stay unflipped until they are written. Example: start 0 and index 8 give 90
			' degrees, which is the point (_arcCenterX, ARCY - ARCR).
			_arcSweep = 360
			PointCount = 32
			For CurrentIndex = 0 To PointCount
				PointsX(CurrentIndex) = _arcCenterX + ARCR * Math.Cos((_arcStartAngle + _arcSweep / PointCount * CurrentIndex) * 6.283184 / 360)
				PointsY(CurrentIndex) = ARCY - ARCR * Math.Sin((_arcStartAngle + _arcSweep / PointCount * CurrentIndex) * 6.283184 / 360)
			Next
			_closedFlag = 1
			If DxfOutputEnabled = 1 Then GOSUBDXPOLY()
			If SxfOutputEnabled = 1 Then GOSUBSXPOLY()
		End If
	End Sub

	''' <summary>
	''' A native arc needs FREEA and RENKA both at 0. Otherwise an open polyline spans _arcSweep,
	''' which the caller must already have set.
	''' </summary>
	Private Sub GOSUBARCOUT()
		If ARCR = 0 Or _arcStartAngle = _arcEndAngle Then Exit Sub
		If FREEA = 0 And RENKA = 0 Then
			FREEA = 1
			If DxfOutputEnabled = 1 Then EmitDxfArc()
			If SxfOutputEnabled = 1 Then EmitSxfArc()
		Else
			' This gives about one segment per 11.25 degrees, with at least 5. A 90-degree sweep
			' gives Int(8.5) = 8 segments; a 30-degree sweep gives 3, which is raised to 5.
			PointCount = CShort(Int(_arcSweep / 11.25 + 0.5))
			If PointCount < 5 Then PointCount = 5
			For CurrentIndex = 0 To PointCount
				PointsX(CurrentIndex) = _arcCenterX + ARCR * Math.Cos((_arcStartAngle + _arcSweep / PointCount * CurrentIndex) * 6.283184 / 360)
				PointsY(CurrentIndex) = ARCY - ARCR * Math.Sin((_arcStartAngle + _arcSweep / PointCount * CurrentIndex) * 6.283184 / 360)
			Next
			_closedFlag = 0
			If DxfOutputEnabled = 1 Then GOSUBDXPOLY()
			If SxfOutputEnabled = 1 Then GOSUBSXPOLY()
		End If
	End Sub

	''' <summary>
	''' The polyline branch writes whatever PointsX/PointsY and PointCount already hold; no ellipse
	''' points are computed here.
	''' </summary>
	Private Sub GOSUBELLOUT()
		If ARCRX = 0 And ARCRY = 0 Then Exit Sub
		If FREEC = 0 Then
			FREEC = 1
			If DxfOutputEnabled = 1 Then EmitDxfEllipse()
			If SxfOutputEnabled = 1 Then EmitSxfEllipse()
		Else
			If DxfOutputEnabled = 1 Then GOSUBDXPOLY()
			If SxfOutputEnabled = 1 Then GOSUBSXPOLY()
		End If
	End Sub

	Private Sub GOSUBELARCOUT()
		' And binds tighter than Or, so this reads as (both radii 0) Or (start = end).
		If ARCRX = 0 And ARCRY = 0 Or _arcStartAngle = _arcEndAngle Then Exit Sub
		If FREEA = 0 And RENKA = 0 Then
			FREEA = 1
			If DxfOutputEnabled = 1 Then EmitDxfEllipse()
			If SxfOutputEnabled = 1 Then GOSUBSXELARC()
		Else
			If DxfOutputEnabled = 1 Then GOSUBDXPOLY()
			If SxfOutputEnabled = 1 Then GOSUBSXPOLY()
		End If
	End Sub

	Private Sub GOSUBSXLINE()
		' Zero-length lines are dropped. A LineWriteMode or LineWeightIndex of 0 is raised to 1,
		' and the shared field keeps that value.
		If StartX2 = EndX And StartY2 = EndY Then Exit Sub
		If LineWriteMode = 0 Then LineWriteMode = 1
		If LineWeightIndex = 0 Then LineWeightIndex = 1
		LineBuffer = "line_feature("
		BuildLayerSelection()
		AppendWeightArgs()
		' This appends to FeatureBuffer as BuildLayerSelection and AppendWeightArgs left it.
		' Example: OriginX 10, StartX2 5 and Scale 2 give x = 30.
		FeatureBuffer = FeatureBuffer & "'" & FormatReal((OriginX + StartX2) * Scale) & "','" & FormatReal((YWIDE - OriginY - StartY2) * Scale) & "','" & FormatReal((OriginX + EndX) * Scale) & "','" & FormatReal((YWIDE - OriginY - EndY) * Scale) & "')"
		WriteSxfRecord()
	End Sub

	Private Sub GOSUBSXPOLY()
ScanPoints:
		' When LineWriteMode is not above 0, NURIC > 0 skips the duplicate scan; otherwise
		' LineWeightIndex becomes 1. A record is written only when both values are above 0.
		If LineWriteMode > 0 Then
		Else
			If NURIC > 0 Then GoTo WriteFeature
			LineWeightIndex = 1
		End If
		For CurrentIndex = 0 To PointCount - 1
			' Removes the later of two equal neighbouring points and rescans from the start.
			If PointsX(CurrentIndex) = PointsX(CurrentIndex + 1) And PointsY(CurrentIndex) = PointsY(CurrentIndex + 1) Then
				For InnerIndex = CurrentIndex + 1 To PointCount - 1
					PointsX(InnerIndex) = PointsX(InnerIndex + 1)
					PointsY(InnerIndex) = PointsY(InnerIndex + 1)
				Next
				PointCount = PointCount - 1
				GoTo ScanPoints
			End If
		Next
WriteFeature:
		If LineWeightIndex > 0 And LineWriteMode > 0 Then
			GOSUBSXPOLYSUB1()
			GOSUBSXPOLYSUB2()
			WriteSxfRecord()
		End If
	End Sub

	Private Sub EmitSxfCircle()
		If ARCR = 0 Then Exit Sub
		LineBuffer = "circle_feature("
		BuildLayerSelection()
		AppendWeightArgs()
		FeatureBuffer = FeatureBuffer & "'" & FormatReal((OriginX + _arcCenterX) * Scale) & "','" & FormatReal((YWIDE - OriginY - ARCY) * Scale) & "','" & FormatReal(ARCR * Scale) & "')"
		WriteSxfRecord()
	End Sub

	''' <summary>
	''' After the centre and scaled radius come a quoted 0 and then the start and end angles, in
	''' degrees and unscaled.
	''' </summary>
	Private Sub EmitSxfArc()
		If ARCR = 0 Or _arcStartAngle = _arcEndAngle Then Exit Sub
		LineBuffer = "arc_feature("
		BuildLayerSelection()
		AppendWeightArgs()
		FeatureBuffer = FeatureBuffer & "'" & FormatReal((OriginX + _arcCenterX) * Scale) & "','" & FormatReal((YWIDE - OriginY - ARCY) * Scale) & "','" & FormatReal(ARCR * Scale) & "'," & FormatQuotedInteger(0) & ","
		FeatureBuffer = FeatureBuffer & "'" & FormatReal(_arcStartAngle) & "','" & FormatReal(_arcEndAngle) & "')"
		WriteSxfRecord()
	End Sub

	Private Sub EmitSxfEllipse()
		If ARCRX = 0 And ARCRY = 0 Then Exit Sub
		LineBuffer = "ellipse_feature("
		BuildLayerSelection()
		AppendWeightArgs()
		' The larger radius becomes the major axis, and > with <= makes exactly one block run.
		' ARCRX 10, ARCRY 5 and _rotation 30 give angle 330; with the radii swapped the angle is
		' 60.
		If ARCRX > ARCRY Then
			RunLength = ARCRX
			RotationAngle = -_rotation
			If RotationAngle < 0 Then RotationAngle += 360
			LengthFactorA = ARCRY
		End If
		If ARCRX <= ARCRY Then
			RunLength = ARCRY
			RotationAngle = 90 - _rotation
			If RotationAngle < 0 Then RotationAngle += 360
			LengthFactorA = ARCRX
		End If
		FeatureBuffer = FeatureBuffer & "'" & FormatReal((OriginX + _arcCenterX) * Scale) & "','" & FormatReal((YWIDE - OriginY - ARCY) * Scale) & "','" & FormatReal(RunLength * Scale) & "','" & FormatReal(LengthFactorA * Scale) & "','" & FormatReal(RotationAngle) & "')"
		WriteSxfRecord()
	End Sub

	Private Sub GOSUBSXELARC()
		If ARCRX = 0 And ARCRY = 0 Or _arcStartAngle = _arcEndAngle Then Exit Sub
		' PointCount is raised by 2 only while WriteNuriPolyline runs, so slots up to PointCount +
		' 2 must already be filled. Clearing NURIC means this record is written once.
		If NURIC <> 0 Then
			PointCount = PointCount + 2
			CurrentLine = "ELA"
			WriteNuriPolyline()
			PointCount = PointCount - 2
			NURIC = 0
		End If
		LineBuffer = "ellipse_arc_feature("
		BuildLayerSelection()
		AppendWeightArgs()
		RunLength = ARCRX
		LengthFactorA = ARCRY
		RotationAngle = -_rotation
		If RotationAngle < 0 Then RotationAngle += 360
		' Equal radii keep ARCRX as the major axis, because the swap needs ARCRX < ARCRY.
		If ARCRX < ARCRY Then
			RunLength = ARCRY
			LengthFactorA = ARCRX
			RotationAngle = 90 - _rotation
			If RotationAngle < 0 Then RotationAngle += 360
		End If
		FeatureBuffer = FeatureBuffer & "'" & FormatReal((OriginX + _arcCenterX) * Scale) & "','" & FormatReal((YWIDE - OriginY - ARCY) * Scale) & "','" & FormatReal(RunLength * Scale) & "','" & FormatReal(LengthFactorA * Scale) & "'," & FormatQuotedInteger(0) & ",'" & FormatReal(RotationAngle) & "','"
		FeatureBuffer = FeatureBuffer & FormatReal(_arcStartAngle) & "','" & FormatReal(_arcEndAngle) & "')"
		WriteSxfRecord()
	End Sub

	''' <summary>
	''' Writes a NURI line, then a line of ONURI, NURIC and the tag in CurrentLine, then a polyline
	''' record whose FeatureBuffer starts fresh with three quoted zeros. LayerSeq stays 11
	''' afterwards.
	''' </summary>
	Private Sub WriteNuriPolyline()
		PrintLine(3, "NURI")
		PrintLine(3, ONURI, NURIC, CurrentLine)
		LineBuffer = "polyline_feature("
		FeatureBuffer = ",'0','0','0',"
		GOSUBSXPOLYSUB2()
		LayerSeq = 11
		WriteSxfRecord()
	End Sub

	Private Sub GOSUBSXPOLYSUB1()
		LineBuffer = "polyline_feature("
		BuildLayerSelection()
		AppendWeightArgs()
	End Sub

	Private Sub GOSUBSXPOLYSUB2()
		' The count is PointCount + 1, followed by the X values and the Y values as two lists, and
		' a closed shape repeats point 0 last. Example: PointCount 2, X 0,1,2, OriginX 0 and Scale
		' 1 append '(0,1,2)','(' followed by the Y values.
		FeatureBuffer = FeatureBuffer & FormatQuotedInteger(PointCount + 1) & ",'("
		For CurrentIndex = 0 To PointCount
			DrawX = PointsX(CurrentIndex)
			If _closedFlag = 1 And CurrentIndex = PointCount Then DrawX = PointsX(0)
			CurrentLine = FormatReal((OriginX + DrawX) * Scale)
			If CurrentIndex < PointCount Then
				CurrentLine &= ","
			Else
				CurrentLine &= ")','("
			End If
			FeatureBuffer &= CurrentLine
		Next
		For CurrentIndex = 0 To PointCount
			DrawY = PointsY(CurrentIndex)
			If _closedFlag = 1 And CurrentIndex = PointCount Then DrawY = PointsY(0)
			CurrentLine = FormatReal((YWIDE - OriginY - DrawY) * Scale)
			If CurrentIndex < PointCount Then
				CurrentLine &= ","
			Else
				CurrentLine &= ")')"
			End If
			FeatureBuffer &= CurrentLine
		Next
	End Sub

	''' <summary>
	''' An SXF record is three lines on file 3, so LineBuffer, LayerSeq and FeatureBuffer must all
	''' be set before this call.
	''' </summary>
	Private Sub WriteSxfRecord()
		PrintLine(3, LineBuffer)
		PrintLine(3, LayerSeq)
		PrintLine(3, FeatureBuffer)
	End Sub

	Private Sub EmitDxfEllipse()
		If Acad2000Flag < 1 Then
			GOSUBDXPOLY()
		Else
			If ARCRX = 0 And ARCRY = 0 Then Exit Sub
			_entityType = "ELLIPSE"
			WriteDxfEntityHeader()
			GroupCode = 10
			DrawX = _arcCenterX
			WriteDxfX()
			GroupCode = 20
			DrawY = ARCY
			WriteDxfY()
			' Example: ARCRX 10, ARCRY 4 and _rotation 30 give angle 330, axis (8.66, -5) times
			' Scale, and ratio 0.4. If ARCRY is larger, the angles shift by 270 modulo 360 (0 and
			' 90 become 270 and 0), and the shared fields keep the shifted values.
			LengthFactorA = ARCRX
			LengthFactorB = ARCRY
			RotationAngle = -_rotation
			If RotationAngle < 0 Then RotationAngle += 360
			If ARCRX < ARCRY Then
				LengthFactorA = ARCRY
				LengthFactorB = ARCRX
				RotationAngle = 90 - _rotation
				If RotationAngle < 0 Then RotationAngle += 360
				_arcStartAngle += 270
				If _arcStartAngle >= 360 Then _arcStartAngle -= 360
				_arcEndAngle += 270
				If _arcEndAngle >= 360 Then _arcEndAngle -= 360
			End If
			GroupCode = 11
			' The major-axis endpoint is relative to the centre, so it takes Scale only.
			RunLength = LengthFactorA * Math.Cos(RotationAngle / 180 * Math.PI)
			WriteDxfRadius()
			GroupCode = 21
			RunLength = LengthFactorA * Math.Sin(RotationAngle / 180 * Math.PI)
			WriteDxfRadius()
			GroupCode = 40
			Angle = LengthFactorB / LengthFactorA
			WriteGroupReal(GroupCode, Angle)
			' A 360-degree sweep writes the full range from 0 to 2 pi; otherwise the degree angles
			' are converted to radians.
			If _arcSweep = 360 Then
				GroupCode = 41
				CurrentLine = " 0.0"
				WriteGroupString(GroupCode, CurrentLine)
				GroupCode = 42
				CurrentLine = Str(2 * Math.PI)
				WriteGroupString(GroupCode, CurrentLine)
			Else
				GroupCode = 41
				Angle = _arcStartAngle * Math.PI / 180
				WriteGroupReal(GroupCode, Angle)
				GroupCode = 42
				Angle = _arcEndAngle * Math.PI / 180
				WriteGroupReal(GroupCode, Angle)
			End If
		End If
	End Sub

	Private Sub EmitDxfCircle()
		If ARCR = 0 Then Exit Sub
		_entityType = "CIRCLE"
		WriteDxfEntityHeader()
		GroupCode = 10
		DrawX = _arcCenterX
		WriteDxfX()
		GroupCode = 20
		DrawY = ARCY
		WriteDxfY()
		GroupCode = 40
		RunLength = ARCR
		WriteDxfRadius()
	End Sub

	Private Sub EmitDxfArc()
		If ARCR = 0 Or _arcStartAngle = _arcEndAngle Then Exit Sub
		_entityType = "ARC"
		WriteDxfEntityHeader()
		GroupCode = 10
		DrawX = _arcCenterX
		WriteDxfX()
		GroupCode = 20
		DrawY = ARCY
		WriteDxfY()
		GroupCode = 40
		RunLength = ARCR
		WriteDxfRadius()
		' The header has already written AcDbCircle for ARC, and AcDbArc must follow it before the
		' angles.
		If Acad2000Flag = 1 Then
			GroupCode = 100
			CurrentLine = "AcDbArc"
			WriteGroupString(GroupCode, CurrentLine)
		End If
		GroupCode = 50
		Angle = _arcStartAngle
		WriteGroupReal(GroupCode, Angle)
		GroupCode = 51
		Angle = _arcEndAngle
		WriteGroupReal(GroupCode, Angle)
	End Sub

	Private Sub GOSUBDXLINE()
		If StartX2 = EndX And StartY2 = EndY Then Exit Sub
		_entityType = "LINE"
		WriteDxfEntityHeader()
		GroupCode = 10
		DrawX = StartX2
		WriteDxfX()
		GroupCode = 20
		DrawY = StartY2
		WriteDxfY()
		GroupCode = 11
		DrawX = EndX
		WriteDxfX()
		GroupCode = 21
		DrawY = EndY
		WriteDxfY()
	End Sub

	Private Sub GOSUBDXPOLY()
		' Without Acad2000Flag this writes a POLYLINE (66 = 1, 70 = closed), then VERTEX entities,
		' then SEQEND; otherwise it writes one LWPOLYLINE with the vertex count in group 90.
		If Acad2000Flag < 1 Then
			_entityType = "POLYLINE"
			WriteDxfEntityHeader()
			GroupCode = 66
			ScratchShort = 1
			WriteGroupInteger(GroupCode, ScratchShort)
			GroupCode = 70
			ScratchShort = _closedFlag
			WriteGroupInteger(GroupCode, ScratchShort)
			' A closed shape drops its last point, a copy of point 0, because group 70 already
			' closes it. A 32-segment circle therefore writes 32 of its 33 points.
			For X = 0 To PointCount - _closedFlag
				_entityType = "VERTEX"
				WriteDxfEntityHeader()
				GroupCode = 10
				DrawX = PointsX(X)
				WriteDxfX()
				GroupCode = 20
				DrawY = PointsY(X)
				WriteDxfY()
			Next
			GroupCode = 0
			CurrentLine = "SEQEND"
			WriteGroupString(GroupCode, CurrentLine)
		Else
			_entityType = "LWPOLYLINE"
			WriteDxfEntityHeader()
			GroupCode = 90
			ScratchShort = PointCount - _closedFlag + 1
			WriteGroupInteger(GroupCode, ScratchShort)
			GroupCode = 70
			ScratchShort = _closedFlag
			WriteGroupInteger(GroupCode, ScratchShort)
			GroupCode = 43
			Angle = 0
			WriteGroupReal(GroupCode, Angle)
			For X = 0 To PointCount - _closedFlag
				GroupCode = 10
				DrawX = PointsX(X)
				WriteDxfX()
				GroupCode = 20
				DrawY = PointsY(X)
				WriteDxfY()
			Next
		End If
	End Sub

	Private Sub WriteDxfEntityHeader()
		_dxfLayer = LayerNames(OUTLY)
		_dxfLineStyle = DxfLineStyles(DxfLineStyleCodes(LineWriteMode))
		' Sets DxfColor as a side effect, which GOSUBPOLYOUT reads later.
		DxfColor = DxfColorCodes(ColourCount)
		GroupCode = 0
		WriteGroupString(GroupCode, _entityType)
		' Group 5 is written as '0' in this branch, while Acad2000Handle only counts. TEXT gets no
		' 370 lineweight.
		If Acad2000Flag = 1 Then
			GroupCode = 5
			WriteGroupString(GroupCode, "0")
			Acad2000Handle = Acad2000Handle + 1
			GroupCode = 100
			WriteGroupString(GroupCode, "AcDbEntity")
		End If
		GroupCode = 8
		WriteGroupString(GroupCode, _dxfLayer)
		If _dxfLineStyle <> "CONTINUOUS" And _dxfLineStyle <> "" Then
			GroupCode = 6
			WriteGroupString(GroupCode, _dxfLineStyle)
		End If
		GroupCode = 62
		WriteGroupInteger(GroupCode, DxfColor)
		If Acad2000Flag = 1 And _entityType <> "TEXT" Then
			GroupCode = 370
			WriteLineweight(GroupCode, DxWeight)
		End If
		GOSUBA2000ACDB()
	End Sub

	''' <summary>
	''' POLYLINE and VERTEX get no marker here. ARC shares AcDbCircle, and EmitDxfArc adds AcDbArc.
	''' </summary>
	Private Sub GOSUBA2000ACDB()
		If Acad2000Flag < 1 Then Exit Sub
		GroupCode = 100
		If _entityType = "TEXT" Then
			WriteGroupString(GroupCode, "AcDbText")
		ElseIf _entityType = "LINE" Then
			WriteGroupString(GroupCode, "AcDbLine")
		ElseIf _entityType = "LWPOLYLINE" Then
			WriteGroupString(GroupCode, "AcDbPolyline")
		ElseIf _entityType = "ELLIPSE" Then
			WriteGroupString(GroupCode, "AcDbEllipse")
		ElseIf _entityType = "CIRCLE" Or _entityType = "ARC" Then
			WriteGroupString(GroupCode, "AcDbCircle")
		ElseIf _entityType = "POINT" Then
			WriteGroupString(GroupCode, "AcDbPoint")
		End If
	End Sub

	''' <summary>
	''' Angle is only a scratch value for WriteGroupReal. WriteDxfY flips Y: YWIDE 100, OriginY 10,
	''' DrawY 20 and Scale 2 write 140.
	''' </summary>
	Private Sub WriteDxfX()
		Angle = (OriginX + DrawX) * Scale
		WriteGroupReal(GroupCode, Angle)
	End Sub

	Private Sub WriteDxfY()
		Angle = (YWIDE - OriginY - DrawY) * Scale
		WriteGroupReal(GroupCode, Angle)
	End Sub

	Private Sub WriteDxfRadius()
		Angle = RunLength * Scale
		WriteGroupReal(GroupCode, Angle)
	End Sub
End Class
