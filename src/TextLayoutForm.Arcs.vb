' Computes the geometry of a shape's arc and turns it into sampled points. GOSUBELARC reads the
' start and end angles from the shape's adjustments and finds which axis extremes the arc reaches
' on a unit circle. GOSUBEL2007 then turns that extent into a center and radius, each as a
' fraction of the shape's width and height. GOSUBARCMIRA applies flips and rotation, and
' GOSUBOBJELARC fills PointsX and PointsY for the circle or ellipse output routines. All steps
' share form fields, with CharAdvance reused as a swap temporary and as the argument and result of
' the mirror helpers.
Option Strict Off
Option Explicit On
Partial Friend Class TextLayoutForm
	Inherits System.Windows.Forms.Form
	
	' 0-360 make format
	' to calculate start/end point
	Private Sub GOSUBELARC()
		' A zero width or height returns before any field is touched, so every arc field keeps its
		' value from the previous shape.
		If _shapeHeight = 0 Or _shapeWidth = 0 Then Exit Sub
		
		' These defaults describe a full sweep and survive if the adjustment reads below fail
		' under Resume Next.
		_arcStartAngle = 0
		_arcEndAngle = 360
		On Error Resume Next
		_arcStartAngle = _shape.Adjustments.Item(1)
		_arcEndAngle = _shape.Adjustments.Item(2)
		' A warning is recorded only when none is set yet, so an earlier warning is never
		' overwritten.
		If Err.Number > 0 And _warningText = "" Then _warningText = "エクセルバージョン違い円弧あり正しく描けません"
		On Error GoTo 0
		
		' This branch uses the sine as it is, while the older branch below negates it, so the two
		' read the vertical direction of the angles oppositely.
		If _excelVersion >= 12 Then
			' Before the extreme tests, the four Box values hold only the extent spanned by the
			' two endpoints. For example, start 0 and end 90 give Left 0, Right 1, Bottom 0 and
			' Top 1.
			BoxLeft = Math.Cos(_arcStartAngle / 180.0! * Math.PI)
			BoxRight = Math.Cos(_arcEndAngle / 180.0! * Math.PI)
			BoxBottom = Math.Sin(_arcStartAngle / 180.0! * Math.PI)
			BoxTop = Math.Sin(_arcEndAngle / 180.0! * Math.PI)
			If BoxLeft > BoxRight Then
				' CharAdvance serves only as a swap temporary here, giving the rule Left <= Right
				' and Bottom <= Top.
				CharAdvance = BoxLeft
				BoxLeft = BoxRight
				BoxRight = CharAdvance
			End If
			If BoxBottom > BoxTop Then
				CharAdvance = BoxBottom
				BoxBottom = BoxTop
				BoxTop = CharAdvance
			End If
			
			_arcSweep = _arcEndAngle - _arcStartAngle
			' A wrap past zero is made positive. For example, start 300 and end 30 give -270,
			' which becomes 90.
			If _arcSweep < 0 Then _arcSweep = _arcSweep + 360
			
			' Each axis extreme the arc passes sets that side of the box to ±1. It also adds one
			' to ARCSX (left and right) or ARCSY (bottom and top), so both counts range from 0
			' to 2.
			ARCSX = 0
			ARCSY = 0
			' The bottom extreme (sine -1 at 270) is tested against start plus sweep, so an arc
			' such as start 200 with sweep 100 (reaching 300) sets it.
			If (_arcStartAngle > 0 And _arcStartAngle + _arcSweep >= 270) Or (_arcStartAngle <= - 90 And _arcStartAngle + _arcSweep >= - 90) Or (_arcStartAngle < 0 And _arcStartAngle >= - 90 And _arcStartAngle + _arcSweep >= 270) Then
				BoxBottom = - 1
				ARCSY = ARCSY + 1
			End If
			' Unlike the top and bottom tests, the left and right tests compare the signs and
			' order of the start and end angles rather than start plus sweep.
			If (_arcStartAngle >= 0 And _arcEndAngle <= 0) Or (_arcStartAngle <= 0 And _arcEndAngle <= 0 And _arcStartAngle > _arcEndAngle) Or (_arcStartAngle >= 0 And _arcEndAngle >= 0 And _arcStartAngle > _arcEndAngle) Then
				BoxLeft = - 1
				ARCSX = ARCSX + 1
			End If
			' For example, start 0 with sweep 90 reaches exactly 90, so Top becomes 1 and ARCSY
			' becomes 1.
			If (_arcStartAngle >= 0 And _arcStartAngle <= 90 And _arcStartAngle + _arcSweep >= 90) Or (_arcStartAngle >= 90 And _arcStartAngle + _arcSweep >= 450) Or (_arcStartAngle <= 0 And _arcStartAngle + _arcSweep >= 90) Then
				BoxTop = 1
				ARCSY = ARCSY + 1
			End If
			If (_arcStartAngle <= 0 And _arcEndAngle >= 0) Or (_arcStartAngle <= 0 And _arcEndAngle <= 0 And _arcStartAngle > _arcEndAngle) Or (_arcStartAngle >= 0 And _arcEndAngle >= 0 And _arcStartAngle > _arcEndAngle) Then
				BoxRight = 1
				ARCSX = ARCSX + 1
			End If
			GOSUBEL2007()
			' Returning here keeps the older-version normalization below from running on angles
			' already handled.
			Exit Sub
		End If
		
		' The older branch maps angles into 0..359, so -90 becomes 270. Two zeros mean a full
		' circle, and any other equal pair leaves with nothing drawn.
		_arcStartAngle = (_arcStartAngle + 360) Mod 360
		_arcEndAngle = (_arcEndAngle + 360) Mod 360
		If _arcStartAngle = 0 And _arcEndAngle = 0 Then _arcEndAngle = 360
		If _arcStartAngle = _arcEndAngle Then Exit Sub
		BoxLeft = Math.Cos(_arcStartAngle / 180.0! * Math.PI)
		BoxRight = Math.Cos(_arcEndAngle / 180.0! * Math.PI)
		BoxBottom = - Math.Sin(_arcStartAngle / 180.0! * Math.PI)
		BoxTop = - Math.Sin(_arcEndAngle / 180.0! * Math.PI)
		If BoxLeft > BoxRight Then
			CharAdvance = BoxLeft
			BoxLeft = BoxRight
			BoxRight = CharAdvance
		End If
		If BoxBottom > BoxTop Then
			CharAdvance = BoxBottom
			BoxBottom = BoxTop
			BoxTop = CharAdvance
		End If
		
		ARCSX = 0
		ARCSY = 0
		' In this branch the arc runs from the start angle downward to the end, passing 90
		' (bottom), 180 (left), 270 (top) and 0 (right). For example, start 135 and end 45 cross
		' only 90. Start 45 and end 80 wrap through 0 and set all four sides, giving ARCSX 2 and
		' ARCSY 2.
		If (_arcStartAngle <= 90 And _arcEndAngle <= 90 And _arcEndAngle > _arcStartAngle) Or (90 <= _arcStartAngle And (_arcEndAngle <= 90 Or _arcStartAngle < _arcEndAngle)) Then
			BoxBottom = - 1
			ARCSY = ARCSY + 1
		End If
		If (_arcStartAngle <= 180 And _arcEndAngle <= 180 And _arcEndAngle > _arcStartAngle) Or (180 <= _arcStartAngle And (_arcEndAngle <= 180 Or _arcStartAngle < _arcEndAngle)) Then
			BoxLeft = - 1
			ARCSX = ARCSX + 1
		End If
		If (_arcStartAngle <= 270 And _arcEndAngle <= 270 And _arcEndAngle > _arcStartAngle) Or (270 <= _arcStartAngle And (_arcEndAngle <= 270 Or _arcStartAngle < _arcEndAngle)) Then
			BoxTop = 1
			ARCSY = ARCSY + 1
		End If
		If _arcStartAngle = 0 Or _arcEndAngle = 0 Or _arcStartAngle < _arcEndAngle Then
			BoxRight = 1
			ARCSX = ARCSX + 1
		End If
		GOSUBEL2007()
	End Sub
	''' <summary>
	''' Turns the extent into center fractions ShapeX1/ShapeY1 and radius fractions ShapeX2/ShapeY2,
	''' chosen by how many extremes each axis reaches. In newer versions it refines them for
	''' stretched ellipses, then mirrors and samples the arc.
	''' </summary>
	Private Sub GOSUBEL2007()
		BeginArrowStyle = _shape.Line.BeginArrowheadStyle
		YASTYE = _shape.Line.EndArrowheadStyle
		' Length and width are read only for a style above 1; otherwise the previous values stay
		' and may still be swapped.
		If BeginArrowStyle > 1 Then
			BeginArrowLength = _shape.Line.BeginArrowheadLength
			BeginArrowWidth = _shape.Line.BeginArrowheadWidth
		End If
		If YASTYE > 1 Then
			YALE = _shape.Line.EndArrowheadLength
			EndArrowWidth = _shape.Line.EndArrowheadWidth
		End If
		' This must follow the arrowhead reads because NormalizeArcAngles can swap the begin and
		' end arrowheads.
		NormalizeArcAngles()
		
		If _arcStartAngle >= 360 Then _arcStartAngle = _arcStartAngle - 360
		If _arcEndAngle > 360 Then _arcEndAngle = _arcEndAngle - 360
		' When no extreme is reached, the arc stays within one quadrant. The center goes to a box
		' corner chosen by the start quadrant. A start of exactly 90, 180 or 270 matches no test
		' and leaves ShapeX1 and ShapeY1 unchanged.
		If ARCSX = 0 And ARCSY = 0 Then
			If _arcStartAngle < 90 Then
				ShapeX1 = 0
				ShapeY1 = 1
			End If
			If 90 < _arcStartAngle And _arcStartAngle < 180 Then
				ShapeX1 = 1
				ShapeY1 = 1
			End If
			If 180 < _arcStartAngle And _arcStartAngle < 270 Then
				ShapeX1 = 1
				ShapeY1 = 0
			End If
			If 270 < _arcStartAngle Then
				ShapeX1 = 0
				ShapeY1 = 0
			End If
			' The radius fraction is the reciprocal of the larger endpoint magnitude, so the far
			' endpoint lands on the box edge. For example, Left 0.5 and Right 0.866 give ShapeX2
			' of about 1.155.
			If Math.Abs(BoxLeft) > Math.Abs(BoxRight) Then
				ShapeX2 = 1 / Math.Abs(BoxLeft)
			Else
				ShapeX2 = 1 / Math.Abs(BoxRight)
			End If
			If Math.Abs(BoxBottom) > Math.Abs(BoxTop) Then
				ShapeY2 = 1 / Math.Abs(BoxBottom)
			Else
				ShapeY2 = 1 / Math.Abs(BoxTop)
			End If
		Else
			' One horizontal extreme means the radius spans the full width. For example, Bottom
			' -0.5 and Top 0.5 give ShapeY1 0.5 and ShapeY2 1.
			If ARCSX = 1 And ARCSY = 0 Then
				If BoxLeft = - 1 Then ShapeX1 = 1
				If BoxRight = 1 Then ShapeX1 = 0
				ShapeY1 = - BoxBottom / (BoxTop - BoxBottom)
				ShapeX2 = 1
				ShapeY2 = 1 / (BoxTop - BoxBottom)
			Else
				If ARCSX = 0 And ARCSY = 1 Then
					If BoxBottom = - 1 Then ShapeY1 = 1
					If BoxTop = 1 Then ShapeY1 = 0
					ShapeX1 = - BoxLeft / (BoxRight - BoxLeft)
					ShapeY2 = 1
					ShapeX2 = 1 / (BoxRight - BoxLeft)
				Else
					' Count pairs with no branch here, such as 2 and 0, leave all four fractions
					' as they were.
					If ARCSX = 2 And ARCSY = 2 Then 'amida
						ShapeX1 = 0.5!
						ShapeY1 = 0.5!
						ShapeX2 = 0.5!
						ShapeY2 = 0.5!
					Else
						If ARCSX = 2 And ARCSY = 1 Then 'tate
							ShapeX1 = 0.5!
							ShapeX2 = 0.5!
							ShapeY1 = - BoxBottom / (BoxTop - BoxBottom)
							ShapeY2 = 1 / (BoxTop - BoxBottom)
						Else
							If ARCSX = 1 And ARCSY = 2 Then 'yoko
								ShapeY1 = 0.5!
								ShapeY2 = 0.5!
								ShapeX1 = - BoxLeft / (BoxRight - BoxLeft)
								ShapeX2 = 1 / (BoxRight - BoxLeft)
							Else
								' For example, Left -1 and Right 0.5 give ShapeX2 = 1/1.5 ≈ 0.667,
								' and since the left side is reached, ShapeX1 is also 0.667.
								If ARCSX = 1 And ARCSY = 1 Then 'ireko
									ShapeX2 = 1 / (BoxRight - BoxLeft)
									ShapeY2 = 1 / (BoxTop - BoxBottom)
									If BoxLeft = - 1 Then ShapeX1 = ShapeX2 Else ShapeX1 = 1 - ShapeX2
									If BoxBottom = - 1 Then ShapeY1 = ShapeY2 Else ShapeY1 = 1 - ShapeY2
								End If
							End If
						End If
					End If
				End If
			End If
		End If
		
		ARCRX = _shapeWidth * ShapeX2
		ARCRY = _shapeHeight * ShapeY2
		_scratchOne = _shapeWidth * ShapeX2
		_scratchTwo = _shapeHeight * ShapeY2
		' CharAdvance is now the ratio of the x radius to the y radius, used to correct endpoints
		' on non-circular ellipses.
		CharAdvance = _scratchOne / _scratchTwo
		' Each endpoint is reprojected by scaling its tangent by the ratio and converting it back,
		' with the signs restored from the original cosine and negated sine. For example, 45
		' degrees with ratio 2 gives atan(2) ≈ 63.4 degrees, which is (0.447, 0.894). A sum below
		' 4 excludes the full-ellipse case.
		If _excelVersion >= 12 And ARCSX + ARCSY < 4 And (CharAdvance < 0.9 Or 1.1 < CharAdvance) Then 'special ellipse
			_scratchOne = Math.Abs(Math.Tan(_arcStartAngle * Math.PI / 180.0#))
			_scratchTwo = Math.Atan(_scratchOne * CharAdvance)
			_adjStartPointX = Math.Abs(Math.Cos(_scratchTwo)) * System.Math.Sign(Math.Cos(_arcStartAngle / 180.0! * Math.PI))
			_adjStartPointY = Math.Abs(Math.Sin(_scratchTwo)) * System.Math.Sign(- Math.Sin(_arcStartAngle / 180.0! * Math.PI))
			_scratchOne = Math.Abs(Math.Tan(_arcEndAngle * Math.PI / 180.0#))
			_scratchTwo = Math.Atan(_scratchOne * CharAdvance)
			_adjEndPointX = Math.Abs(Math.Cos(_scratchTwo)) * System.Math.Sign(Math.Cos(_arcEndAngle / 180.0! * Math.PI))
			_adjEndPointY = Math.Abs(Math.Sin(_scratchTwo)) * System.Math.Sign(- Math.Sin(_arcEndAngle / 180.0! * Math.PI))
			If _adjStartPointX > _adjEndPointX Then
				_scratchOne = _adjStartPointX
				_adjStartPointX = _adjEndPointX
				_adjEndPointX = _scratchOne
			End If
			If _adjStartPointY > _adjEndPointY Then
				_scratchOne = _adjStartPointY
				_adjStartPointY = _adjEndPointY
				_adjEndPointY = _scratchOne
			End If
			' Sides at an axis extreme stay at exactly ±1, overriding the reprojected values.
			If BoxLeft = - 1 Then _adjStartPointX = - 1
			If BoxBottom = - 1 Then _adjStartPointY = - 1
			If BoxRight = 1 Then _adjEndPointX = 1
			If BoxTop = 1 Then _adjEndPointY = 1
			If ARCSX = 1 And ARCSY = 0 Then
				If BoxLeft = - 1 Then ShapeX1 = 1
				If BoxRight = 1 Then ShapeX1 = 0
				ShapeY1 = - _adjStartPointY / (_adjEndPointY - _adjStartPointY)
				ShapeX2 = 1
				ShapeY2 = 1 / (_adjEndPointY - _adjStartPointY)
			Else
				If ARCSX = 0 And ARCSY = 1 Then
					If BoxBottom = - 1 Then ShapeY1 = 1
					If BoxTop = 1 Then ShapeY1 = 0
					ShapeX1 = - _adjStartPointX / (_adjEndPointX - _adjStartPointX)
					ShapeY2 = 1
					ShapeX2 = 1 / (_adjEndPointX - _adjStartPointX)
				Else
					If ARCSX = 2 And ARCSY = 1 Then 'tate
						ShapeX1 = 0.5!
						ShapeX2 = 0.5!
						ShapeY1 = - _adjStartPointY / (_adjEndPointY - _adjStartPointY)
						ShapeY2 = 1 / (_adjEndPointY - _adjStartPointY)
					Else
						If ARCSX = 1 And ARCSY = 2 Then 'yoko
							ShapeY1 = 0.5!
							ShapeY2 = 0.5!
							ShapeX1 = - _adjStartPointX / (_adjEndPointX - _adjStartPointX)
							ShapeX2 = 1 / (_adjEndPointX - _adjStartPointX)
						Else
							If ARCSX = 1 And ARCSY = 1 Then 'ireko
								ShapeX2 = 1 / (_adjEndPointX - _adjStartPointX)
								ShapeY2 = 1 / (_adjEndPointY - _adjStartPointY)
								If BoxLeft = - 1 Then ShapeX1 = ShapeX2 Else ShapeX1 = 1 - ShapeX2
								If BoxBottom = - 1 Then ShapeY1 = ShapeY2 Else ShapeY1 = 1 - ShapeY2
							End If
						End If
					End If
				End If
			End If
		End If
		' The radii are recomputed because the fractions may have changed in the refined case
		' table.
		ARCRX = _shapeWidth * ShapeX2
		ARCRY = _shapeHeight * ShapeY2
		
		GOSUBARCMIRA()
		' With any arrowhead, the last two sampled points are copied into ShapeX1..ShapeY2. A
		' single flip swaps the arrowhead ends back.
		If BeginArrowStyle = 0 And YASTYE = 0 Then
		Else
			ShapeX1 = PointsX(PointCount)
			ShapeY1 = PointsY(PointCount)
			ShapeX2 = PointsX(PointCount - 1)
			ShapeY2 = PointsY(PointCount - 1)
			If FlipVertical <> FlipHorizontal Then GOSUBYABE()
		End If
	End Sub
	
	''' <summary>
	''' Reruns the mirroring from the saved angle pair instead of the current angles.
	''' </summary>
	Private Sub GOSUBARCMIRAOK()
		_arcStartAngle = _savedStartAngle
		_arcEndAngle = _savedEndAngle
		GOSUBARCMIRA()
	End Sub
	
	Private Sub GOSUBARCMIRA()
		' A vertical flip mirrors the center fraction and negates both angles. A horizontal flip
		' maps each angle a to sign(a)*180 - a.
		If FlipVertical Then
			ShapeY1 = 1 - ShapeY1
			CharAdvance = _arcStartAngle
			MirrorAngleVertical()
			_arcStartAngle = CharAdvance
			CharAdvance = _arcEndAngle
			MirrorAngleVertical()
			_arcEndAngle = CharAdvance
		End If
		If FlipHorizontal Then
			ShapeX1 = 1 - ShapeX1
			CharAdvance = _arcStartAngle
			MirrorAngleHorizontal()
			_arcStartAngle = CharAdvance
			CharAdvance = _arcEndAngle
			MirrorAngleHorizontal()
			_arcEndAngle = CharAdvance
		End If
		' Exactly one flip reverses the arc's direction, so start and end trade places. Two flips
		' need no swap.
		If FlipVertical <> FlipHorizontal Then
			CharAdvance = _arcStartAngle
			_arcStartAngle = _arcEndAngle
			_arcEndAngle = CharAdvance
		End If
		
		' The two branches are identical except that the second skips rotating the center when
		' OBJTYPE is 9 or 25.
		If _excelVersion * GOKAN < 12 Then
			_arcCenterX = _shapeLeft + _shapeWidth * ShapeX1
			ARCY = _shapeTop + _shapeHeight * ShapeY1
			ARCRX = _shapeWidth * ShapeX2
			ARCRY = _shapeHeight * ShapeY2
			' The center is rotated about the box center. With CosRotation 0 and SinRotation 1, an
			' offset of (10, 0) becomes (0, -10).
			If _rotation <> 0 Then
				EndX = _shapeLeft + _shapeWidth / 2
				EndY = _shapeTop + _shapeHeight / 2
				
				StartX2 = _arcCenterX - EndX
				StartY2 = ARCY - EndY
				
				_arcCenterX = EndX + StartX2 * CosRotation + StartY2 * SinRotation
				ARCY = EndY + StartY2 * CosRotation - StartX2 * SinRotation
			End If
			' If end minus start differs from _arcSweep by more than 0.1 degrees, the pair is
			' taken as reversed and swapped. The end is then rebuilt as start plus sweep. For
			' example, 300 and 30 with sweep 90 become 300 and 390, which match, so the end wraps
			' back to 30.
			If _arcStartAngle < 0 Then _arcStartAngle = _arcStartAngle + 360
			If _arcEndAngle < 0 Then _arcEndAngle = _arcEndAngle + 360
			If _arcStartAngle > _arcEndAngle Then _arcEndAngle = _arcEndAngle + 360
			If Math.Abs(_arcEndAngle - _arcStartAngle - _arcSweep) > 0.1 Then
				CharAdvance = _arcStartAngle
				_arcStartAngle = _arcEndAngle
				_arcEndAngle = CharAdvance
			End If
			If _arcStartAngle >= 360 Then _arcStartAngle = _arcStartAngle - 360
			_arcEndAngle = _arcStartAngle + _arcSweep
			If _arcEndAngle > 360 Then _arcEndAngle = _arcEndAngle - 360
			GOSUBOBJELARC()
		Else
			_arcCenterX = _shapeLeft + _shapeWidth * ShapeX1
			ARCY = _shapeTop + _shapeHeight * ShapeY1
			ARCRX = _shapeWidth * ShapeX2
			ARCRY = _shapeHeight * ShapeY2
			If _rotation <> 0 And OBJTYPE <> 9 And OBJTYPE <> 25 Then
				EndX = _shapeLeft + _shapeWidth / 2
				EndY = _shapeTop + _shapeHeight / 2
				
				StartX2 = _arcCenterX - EndX
				StartY2 = ARCY - EndY
				
				_arcCenterX = EndX + StartX2 * CosRotation + StartY2 * SinRotation
				ARCY = EndY + StartY2 * CosRotation - StartX2 * SinRotation
			End If
			If _arcStartAngle < 0 Then _arcStartAngle = _arcStartAngle + 360
			If _arcEndAngle < 0 Then _arcEndAngle = _arcEndAngle + 360
			If _arcStartAngle > _arcEndAngle Then _arcEndAngle = _arcEndAngle + 360
			If Math.Abs(_arcEndAngle - _arcStartAngle - _arcSweep) > 0.1 Then
				CharAdvance = _arcStartAngle
				_arcStartAngle = _arcEndAngle
				_arcEndAngle = CharAdvance
			End If
			If _arcStartAngle >= 360 Then _arcStartAngle = _arcStartAngle - 360
			_arcEndAngle = _arcStartAngle + _arcSweep
			If _arcEndAngle > 360 Then _arcEndAngle = _arcEndAngle - 360
			GOSUBOBJELARC()
		End If
	End Sub
	
	''' <summary>
	''' Newer versions reflect the arc with start = 360 - end, so start 30, end 120 and sweep 90
	''' become 240 and 330. The direction reverses, so the arrowheads always swap.
	''' </summary>
	Private Sub NormalizeArcAngles()
		
		If _excelVersion >= 12 Then
			_arcStartAngle = 360 - _arcEndAngle
			_arcEndAngle = _arcStartAngle + _arcSweep
			If _arcStartAngle >= 360 Then _arcStartAngle = _arcStartAngle - 360
			If _arcEndAngle >= 360 Then _arcEndAngle = _arcEndAngle - 360
			GOSUBYABE()
		Else
			' Older angles run from start down to end, so the sweep is start minus end. For
			' example, 135 and 45 give 90.
			If System.Math.Sign(_arcStartAngle) >= 0 And System.Math.Sign(_arcEndAngle) >= 0 Then
				_arcSweep = _arcStartAngle - _arcEndAngle
			ElseIf System.Math.Sign(_arcStartAngle) <= 0 And System.Math.Sign(_arcEndAngle) <= 0 Then 
				_arcSweep = _arcStartAngle - _arcEndAngle
			ElseIf _arcStartAngle < 0 Then 
				' A negative start with a positive end is measured through 180. For example, -90
				' and 90 give 90 + 90 = 180.
				_arcSweep = 180 - _arcEndAngle + (180 + _arcStartAngle)
			ElseIf _arcEndAngle < 0 Then 
				_arcSweep = _arcStartAngle - _arcEndAngle
			End If
			If _arcSweep < 0 Then _arcSweep = 360 + _arcSweep
			If _arcStartAngle < 0 Then _arcStartAngle = _arcStartAngle + 360
			If _arcEndAngle < 0 Then _arcEndAngle = _arcEndAngle + 360
			' A mismatched pair is swapped, and the arrowheads are swapped with it so they stay on
			' the same physical ends.
			If Math.Abs(_arcEndAngle - _arcStartAngle - _arcSweep) > 0.1 Then
				CharAdvance = _arcStartAngle
				_arcStartAngle = _arcEndAngle
				_arcEndAngle = CharAdvance
				GOSUBYABE()
			End If
			If _arcStartAngle >= 360 Then _arcStartAngle = _arcStartAngle - 360
			_arcEndAngle = _arcStartAngle + _arcSweep
		End If
	End Sub
	
	''' <summary>
	''' Swaps style, length and width between the begin and end arrowheads. Calling it twice
	''' restores the original state.
	''' </summary>
	Private Sub GOSUBYABE()
		YASTY = BeginArrowStyle
		BeginArrowStyle = YASTYE
		YASTYE = YASTY
		_swapArrowLength = BeginArrowLength
		BeginArrowLength = YALE
		YALE = _swapArrowLength
		_swapArrowWidth = BeginArrowWidth
		BeginArrowWidth = EndArrowWidth
		EndArrowWidth = _swapArrowWidth
	End Sub
	
	Private Sub MirrorAngleHorizontal()
		' For example, 30 becomes 150, -30 becomes -150, 0 becomes 180, and 180 becomes 0.
		If CharAdvance = 0 Then CharAdvance = 180 Else CharAdvance = System.Math.Sign(CharAdvance) * 180 - CharAdvance
	End Sub
	
	Private Sub MirrorAngleVertical()
		CharAdvance = - CharAdvance
	End Sub
	
	Private Sub GOSUBAK0()
		' _angleResult is the direction in radians, in 0..2π, from the center to the text end
		' point. For example, center (0,0) and end (1,1) give π/4, and an end directly right of
		' the center gives 0.
		If CenterX = TextEndX Then
			_angleResult = (2 + System.Math.Sign(CenterY - TextEndY)) * 3.14159 / 2
		ElseIf CenterY = TextEndY Then 
			_angleResult = (1 + System.Math.Sign(CenterX - TextEndX)) * 3.14159 / 2
		Else
			
			_angleResult = - Math.Atan((TextEndY - CenterY) / (CenterX - TextEndX)) + (System.Math.Sign(CenterX - TextEndX) * 3.14159 + 3.14159) / 2
			If _angleResult < 0 Then _angleResult = _angleResult + 3.14159 * 2
		End If
	End Sub
	
	Private Sub GOSUBOBJELARC()
		' ARCR is the mean of ten ellipse radii sampled across the sweep. It is used as a circular
		' radius when arrowheads are drawn.
		ARCR = 0
		For X = 0 To 9
			ARCR = ARCR + Math.Sqrt((ARCRX * Math.Cos((_arcStartAngle + _arcSweep / 10 * X) * Math.PI / 180)) ^ 2 + (ARCRY * Math.Sin((_arcStartAngle + _arcSweep / 10 * X) * Math.PI / 180)) ^ 2) / 10
		Next 
		
		' Zero radii are replaced with a small fraction of Scale so the ratios below never divide
		' by zero.
		If ARCRX = 0 Then ARCRX = Scale / 10000
		If ARCRY = 0 Then ARCRY = Scale / 10000
		
		If _excelVersion >= 12! Then
			CharAdvance = ARCRY / ARCRX
			PreviousWidth = _arcStartAngle
			' Angles within 1 degree of an axis are kept, since their tangent there is zero or
			' unbounded. Others are converted with atan(tan(a)/ratio) and moved back into the
			' original quadrant, and PreviousWidth holds the original angle.
			If Math.Abs(_arcStartAngle) < 1 Then
			ElseIf Math.Abs(_arcStartAngle) > 89 And Math.Abs(_arcStartAngle) < 91 Then 
			ElseIf Math.Abs(_arcStartAngle) > 179 And Math.Abs(_arcStartAngle) < 181 Then 
			ElseIf Math.Abs(_arcStartAngle) > 269 And Math.Abs(_arcStartAngle) < 271 Then 
			Else
				_scratchOne = Math.Abs(Math.Tan(_arcStartAngle * Math.PI / 180#))
				_arcStartAngle = Math.Round(Math.Atan(_scratchOne / CharAdvance) * 180.0! / Math.PI, 2)
				If PreviousWidth > 270 Then
					_arcStartAngle = 360 - _arcStartAngle
				ElseIf PreviousWidth > 180 Then 
					_arcStartAngle = 180 + _arcStartAngle
				ElseIf PreviousWidth > 90 Then 
					_arcStartAngle = 180 - _arcStartAngle
				ElseIf PreviousWidth > 0 Then 
					_arcStartAngle = _arcStartAngle
				ElseIf PreviousWidth > - 90 Then 
					_arcStartAngle = - _arcStartAngle
				ElseIf PreviousWidth > - 180 Then 
					_arcStartAngle = - 180 + _arcStartAngle
				ElseIf PreviousWidth > - 270 Then 
					_arcStartAngle = - 360 + _arcStartAngle
				Else
					_arcStartAngle = 360 - _arcStartAngle
				End If
			End If
			PreviousWidth = _arcEndAngle
			If Math.Abs(_arcEndAngle) < 1 Then
			ElseIf Math.Abs(_arcEndAngle) > 89 And Math.Abs(_arcEndAngle) < 91 Then 
			ElseIf Math.Abs(_arcEndAngle) > 179 And Math.Abs(_arcEndAngle) < 181 Then 
			ElseIf Math.Abs(_arcEndAngle) > 269 And Math.Abs(_arcEndAngle) < 271 Then 
			Else
				_scratchOne = Math.Abs(Math.Tan(_arcEndAngle * Math.PI / 180#))
				_arcEndAngle = Math.Round(Math.Atan(_scratchOne / CharAdvance) * 180.0! / Math.PI, 2)
				If PreviousWidth > 270 Then
					_arcEndAngle = 360 - _arcEndAngle
				ElseIf PreviousWidth > 180 Then 
					_arcEndAngle = 180 + _arcEndAngle
				ElseIf PreviousWidth > 90 Then 
					_arcEndAngle = 180 - _arcEndAngle
				ElseIf PreviousWidth > 0 Then 
					_arcEndAngle = _arcEndAngle
				ElseIf PreviousWidth > - 90 Then 
					_arcEndAngle = - _arcEndAngle
				ElseIf PreviousWidth > - 180 Then 
					_arcEndAngle = - 180 + _arcEndAngle
				ElseIf PreviousWidth > - 270 Then 
					_arcEndAngle = - 360 + _arcEndAngle
				Else
					_arcEndAngle = 360 - _arcEndAngle
				End If
			End If
			_arcSweep = _arcEndAngle - _arcStartAngle
			If _arcSweep < 0 Then _arcSweep = _arcSweep + 360
		End If
		
		CharAdvance = ARCRX / ARCRY
		If CharAdvance > 1 Then CharAdvance = 1 / CharAdvance
		' CharAdvance becomes the smaller radius over the larger. Near-circular arcs (or, for a
		' ratio at or above the limit, any sweep under 30) take the circle output; otherwise the
		' ellipse output is used.
		If CharAdvance >= CircleRatio + _circleLimitExtra And (ARCRX * (1 - CharAdvance) < Scale * 2 Or _arcSweep < 30) Then
			' Segments are about 11.25 degrees each, with at least 5. For example, sweep 90 gives
			' 8, while sweep 30 gives 3, which is raised to 5.
			PointCount = Int(_arcSweep / 11.25 + 0.5)
			If PointCount < 5 Then PointCount = 5
			For X = 0 To PointCount
				PointsX(X) = _arcCenterX + ARCRX * Math.Cos((_arcStartAngle + _arcSweep / PointCount * X) * Math.PI / 180.0!)
				PointsY(X) = ARCY - ARCRY * Math.Sin((_arcStartAngle + _arcSweep / PointCount * X) * Math.PI / 180.0!)
			Next 
			If _arcSweep > 359 Then
				GOSUBCIROUT()
			Else
				' The circle output takes angles relative to the rotation, wrapped into 0..359.
				_arcStartAngle = _arcStartAngle - _rotation
				_arcEndAngle = _arcEndAngle - _rotation
				If _arcStartAngle < 0 Then _arcStartAngle = _arcStartAngle + 360
				If _arcEndAngle < 0 Then _arcEndAngle = _arcEndAngle + 360
				If _arcStartAngle >= 360 Then _arcStartAngle = _arcStartAngle - 360
				If _arcEndAngle >= 360 Then _arcEndAngle = _arcEndAngle - 360
				' With arrowheads, the outline is resampled on the mean radius and closed back to
				' the first point. It passes through the center unless OBJ is "PubChord".
				If BeginArrowStyle <> 0 Or YASTYE <> 0 Then
					PointCount = Int(_arcSweep / 11.25 + 0.5)
					If PointCount < 5 Then PointCount = 5
					For X = 0 To PointCount
						PointsX(X) = _arcCenterX + ARCR * Math.Cos((_arcStartAngle + _arcSweep / PointCount * X) * Math.PI / 180.0!)
						PointsY(X) = ARCY - ARCR * Math.Sin((_arcStartAngle + _arcSweep / PointCount * X) * Math.PI / 180.0!)
					Next 
					If OBJ <> "PubChord" Then
						PointCount = PointCount + 1
						PointsX(PointCount) = _arcCenterX
						PointsY(PointCount) = ARCY
					End If
					PointCount = PointCount + 1
					PointsX(PointCount) = PointsX(0)
					PointsY(PointCount) = PointsY(0)
				End If
				GOSUBARCOUT()
			End If
		Else
			PointCount = Int(_arcSweep / 11.25 + 0.5)
			If PointCount < 5 Then PointCount = 5
			For X = 0 To PointCount
				PointsX(X) = _arcCenterX + ARCRX * Math.Cos((_arcStartAngle + _arcSweep / PointCount * X) * Math.PI / 180.0!)
				PointsY(X) = ARCY - ARCRY * Math.Sin((_arcStartAngle + _arcSweep / PointCount * X) * Math.PI / 180.0!)
			Next 
			' The center and the first point are stored after the samples without raising
			' PointCount.
			PointsX(PointCount + 1) = _arcCenterX
			PointsY(PointCount + 1) = ARCY
			PointsX(PointCount + 2) = PointsX(0)
			PointsY(PointCount + 2) = PointsY(0)
			If _rotation <> 0 Then
				EndX = _arcCenterX
				EndY = ARCY
				
				GOSUBELPRO()
			End If
			If _arcSweep > 359 Then
				' _closedFlag marks a full sweep for the output routine.
				_closedFlag = 1
				GOSUBELLOUT()
			Else
				If _arcEndAngle >= 360 Then _arcEndAngle = _arcEndAngle - 360
				_closedFlag = 0
				GOSUBELARCOUT()
			End If
		End If
	End Sub
	'''''''''''''' End ELARCDRAW
	
	Private Sub GOSUBPOLYMI()
		' Converts unit-fraction points into box coordinates in place, applying flips and skipping
		' any point equal to the last one kept. This works in place because InnerIndex never
		' passes CurrentIndex. When closed, the final input point is excluded from the loop.
		InnerIndex = - 1
		For CurrentIndex = 0 To PointCount - _closedFlag
			StartX2 = PointsX(CurrentIndex)
			StartY2 = PointsY(CurrentIndex)
			If FlipVertical Then
				StartY2 = 1 - StartY2
			End If
			If FlipHorizontal Then
				StartX2 = 1 - StartX2
			End If
			If InnerIndex = - 1 Then
				GoTo SUITORI
			ElseIf PointsX(InnerIndex) = _shapeLeft + _shapeWidth * StartX2 And PointsY(InnerIndex) = _shapeTop + _shapeHeight * StartY2 Then 
				GoTo TSUGI
			End If
SUITORI: 
			InnerIndex = InnerIndex + 1
			PointsX(InnerIndex) = _shapeLeft + _shapeWidth * StartX2
			PointsY(InnerIndex) = _shapeTop + _shapeHeight * StartY2
TSUGI: 
		Next 
		
		' Trailing points that repeat the first point of a closed outline are dropped.
		While InnerIndex > 0 And _closedFlag = 1 And PointsX(0) = PointsX(InnerIndex) And PointsY(0) = PointsY(InnerIndex)
			InnerIndex = InnerIndex - 1
		End While
		' For example, a closed outline with five distinct points ends with InnerIndex 4 and
		' PointCount 5.
		PointCount = InnerIndex + _closedFlag
		
		If _rotation <> 0 Then
			GOSUBPOLRO()
		End If
	End Sub
	
	Private Sub GOSUBPOLRO()
		' The polygon pivot is the box center, while GOSUBEL2007's ellipse path pivots on the arc
		' center.
		EndX = _shapeLeft + _shapeWidth / 2
		EndY = _shapeTop + _shapeHeight / 2
		
		GOSUBELPRO()
	End Sub
	
	Private Sub GOSUBELPRO()
		' Rotates points 0..PointCount in place about (EndX, EndY) with the same formula used for
		' the arc center.
		For CurrentIndex = 0 To PointCount
			StartX2 = PointsX(CurrentIndex) - EndX
			StartY2 = PointsY(CurrentIndex) - EndY
			
			PointsX(CurrentIndex) = EndX + StartX2 * CosRotation + StartY2 * SinRotation
			PointsY(CurrentIndex) = EndY + StartY2 * CosRotation - StartX2 * SinRotation
		Next 
	End Sub
	
	Private Sub GOSUBLINEOUT()
		' Zero-length segments are skipped. Each output format is written only when its flag
		' equals 1.
		If StartX2 = EndX And StartY2 = EndY Then Exit Sub
		If DxfOutputEnabled = 1 Then GOSUBDXLINE()
		If SxfOutputEnabled = 1 Then GOSUBSXLINE()
	End Sub
	
End Class
