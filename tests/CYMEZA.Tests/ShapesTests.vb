Imports System.IO.Compression
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports NPOI.HSSF.UserModel

''' <summary>Shapes, from .xlsx and .xls drawings. Shapes sit on the grid of CellsTests.</summary>
Module ShapesTests
    ''' <summary>A 1 x 1 PNG.</summary>
    ReadOnly Png As Byte() = System.Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8DwHwAFBQIAX8jx0gAAAABJRU5ErkJggg==")

    ''' <summary>Replaces the preset geometry "hexagon" of an .xlsx drawing with a freeform path
    ''' (an open polyline from the bottom-left over the top middle to the bottom-right), as Excel
    ''' writes one; NPOI writes no freeform itself.</summary>
    Sub MakeFreeform(ByVal file As String)
        ' Update mode lets the drawing part be read and rewritten inside the saved workbook.
        Using zip As ZipArchive = ZipFile.Open(file, ZipArchiveMode.Update)
            Dim entry As ZipArchiveEntry = zip.GetEntry("xl/drawings/drawing1.xml")
            Dim xml As String
            Using r As New StreamReader(entry.Open())
                xml = r.ReadToEnd()
            End Using
            ' The entry is removed and written anew rather than overwritten, so the new part holds
            ' only the new text. Its text is read first, while the entry still exists.
            entry.Delete()
            ' Only this exact preset element is replaced; if the saved XML spells it differently,
            ' the drawing keeps its hexagon. The path's 100 by 100 frame has the points (0,100),
            ' (50,0) and (100,100).
            xml = xml.Replace("<a:prstGeom prst=""hexagon""><a:avLst/></a:prstGeom>", "<a:custGeom><a:avLst/><a:gdLst/><a:ahLst/><a:cxnLst/><a:rect l=""0"" t=""0"" r=""r"" b=""b""/><a:pathLst><a:path w=""100"" h=""100""><a:moveTo><a:pt x=""0"" y=""100""/></a:moveTo><a:lnTo><a:pt x=""50"" y=""0""/></a:lnTo><a:lnTo><a:pt x=""100"" y=""100""/></a:lnTo></a:path></a:pathLst></a:custGeom>")
            Using w As New StreamWriter(zip.CreateEntry("xl/drawings/drawing1.xml").Open())
                w.Write(xml)
            End Using
        End Using
    End Sub

    Function XlsxShapes(ByVal dir As String) As String
        Dim file As String = Books.Save(dir, "図形.xlsx",
            Sub(wb)
                Dim sh As ISheet = Grid(wb, "表", 20, 12)
                Dim dr As XSSFDrawing = CType(sh.CreateDrawingPatriarch(), XSSFDrawing)
                ' Every anchor has zero offsets, so each shape spans exactly from the corner of
                ' column c1, row r1 to that of column c2, row r2.
                Dim at = Function(c1 As Integer, r1 As Integer, c2 As Integer, r2 As Integer) CType(dr.CreateAnchor(0, 0, 0, 0, c1, r1, c2, r2), XSSFClientAnchor)
                Dim shapes As New List(Of XSSFShape)
                Dim line As XSSFConnector = dr.CreateConnector(at(1, 1, 3, 3)) : line.Name = "Straight Connector 1" : shapes.Add(line)
                Dim arrow As XSSFConnector = dr.CreateConnector(at(4, 1, 6, 3)) : arrow.Name = "Straight Connector 2" : shapes.Add(arrow)
                ' A triangle tail end turns the second connector into an arrow.
                arrow.GetCTConnector().spPr.AddNewLn().tailEnd = New NPOI.OpenXmlFormats.Dml.CT_LineEndProperties With {.type = NPOI.OpenXmlFormats.Dml.ST_LineEndType.triangle}
                ' Each entry has the form "preset:name". The part before the colon is parsed as an
                ' ST_ShapeType member, and the part after becomes the shape's name. The array
                ' places gives the anchor for the same index.
                Dim kinds As String() = {"rect:Rectangle 3", "rect:TextBox 4", "ellipse:Oval 5", "ellipse:Oval 6", "arc:Arc 7", "hexagon:Freeform 8", "triangle:Isosceles Triangle 10", "rect:Rectangle 11"}
                Dim places As Integer()() = {New Integer() {7, 1, 9, 3}, New Integer() {1, 4, 4, 6}, New Integer() {8, 4, 9, 5}, New Integer() {5, 4, 7, 5}, New Integer() {1, 7, 3, 9}, New Integer() {4, 7, 6, 9}, New Integer() {1, 13, 3, 15}, New Integer() {4, 13, 6, 15}}
                For i As Integer = 0 To kinds.Length - 1
                    Dim p As Integer() = places(i)
                    Dim a As XSSFClientAnchor = at(p(0), p(1), p(2), p(3))
                    ' The circle: 36 points square, one column and 15 points of the next.
                    If i = 2 Then a.Dx2 = 15 * 12700
                    Dim s As XSSFSimpleShape = dr.CreateSimpleShape(a)
                    s.ShapeType = CInt([Enum].Parse(GetType(NPOI.OpenXmlFormats.Dml.ST_ShapeType), kinds(i).Split(":"c)(0)))
                    s.Name = kinds(i).Split(":"c)(1)
                    shapes.Add(s)
                    If i = 1 Then s.SetText("箱の文字")
                    ' The picture goes into the list right after Freeform 8 and before Isosceles
                    ' Triangle 10.
                    If i = 5 Then shapes.Add(CType(dr.CreatePicture(at(7, 7, 9, 9), wb.AddPicture(Png, PictureType.PNG)), XSSFPicture))
                Next
                For Each s As XSSFShape In shapes
                    If TypeOf s IsNot XSSFPicture Then s.SetLineStyleColor(0, 0, 0) : s.LineWidth = 0.75
                Next
            End Sub)
        ' The workbook must be saved before its zip can be edited, so the hexagon becomes a
        ' freeform only at this point.
        MakeFreeform(file)
        Return file
    End Function

    Function XlsShapes(ByVal dir As String) As String
        Return Books.Save(dir, "図形.xls",
            Sub(wb)
                Dim sh As ISheet = Grid(wb, "表", 20, 12)
                Dim dr As HSSFPatriarch = CType(sh.CreateDrawingPatriarch(), HSSFPatriarch)
                Dim at = Function(c1 As Integer, r1 As Integer, c2 As Integer, r2 As Integer) New HSSFClientAnchor(0, 0, 0, 0, c1, r1, c2, r2)
                Dim simple = Function(type As Integer, a As HSSFClientAnchor) As HSSFSimpleShape
                                 Dim s As HSSFSimpleShape = dr.CreateSimpleShape(a)
                                 s.ShapeType = type
                                 Return s
                             End Function
                simple(HSSFSimpleShape.OBJECT_TYPE_LINE, at(1, 1, 3, 3))
                ' Anchored from row 3 up to row 1, so this line runs the other way from its .xlsx
                ' counterpart. The test expects it from (4,3) to (6,1).
                simple(HSSFSimpleShape.OBJECT_TYPE_LINE, at(4, 3, 6, 1))
                simple(HSSFSimpleShape.OBJECT_TYPE_RECTANGLE, at(7, 1, 9, 3))
                Dim box As HSSFTextbox = CType(dr.CreateTextbox(at(1, 4, 4, 6)), HSSFTextbox)
                box.String = New HSSFRichTextString("箱の文字")
                simple(HSSFSimpleShape.OBJECT_TYPE_OVAL, New HSSFClientAnchor(0, 0, 731, 0, 8, 4, 9, 5))
                simple(HSSFSimpleShape.OBJECT_TYPE_OVAL, at(5, 4, 7, 5))
                simple(HSSFSimpleShape.OBJECT_TYPE_ARC, at(1, 7, 3, 9))
                Dim poly As HSSFPolygon = dr.CreatePolygon(at(4, 7, 6, 9))
                poly.SetPolygonDrawArea(100, 100)
                ' Uses the same three points in the same 100 by 100 frame as the .xlsx freeform
                ' path.
                poly.SetPoints({0, 50, 100}, {100, 0, 100})
                dr.CreatePicture(at(7, 7, 9, 9), wb.AddPicture(Png, PictureType.PNG))
                ' This type and the last rectangle are both expected as boxes with both diagonals.
                simple(HSSFSimpleShape.OBJECT_TYPE_MICROSOFT_OFFICE_DRAWING, at(1, 13, 3, 15))
                simple(HSSFSimpleShape.OBJECT_TYPE_RECTANGLE, at(4, 13, 6, 15))
            End Sub)
    End Function

    Function Converted(ByVal dir As String, ByVal file As String) As String
        Dim f As CYMEZA.TextLayoutForm = StartForm()
        OpenBook(f, dir, file)
        Convert(f, {DialogResult.No}, "表")
        ' Outputs are named after the book without its extension, plus the sheet name. For
        ' example, 図形.xlsx gives the prefix 図形表 in DIR, to which .sfc or .dxf is added.
        Return Path.Combine(dir, Path.GetFileNameWithoutExtension(file) & "表")
    End Function

    ''' <summary>Whether a line feature joins the two points, either way round.</summary>
    Function HasLine(ByVal lines As List(Of Double()), ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Boolean
        ' Only the first four numbers of each line are compared, each through Near.
        Return lines.Any(Function(l) Near(l.Take(4).ToArray(), {x1, y1, x2, y2}) OrElse Near(l.Take(4).ToArray(), {x2, y2, x1, y1}))
    End Function

    ''' <summary>The box of columns c1 to c2 and rows r1 to r2 (edges), crossed or not.</summary>
    Sub CheckBox(ByVal lines As List(Of Double()), ByVal c1 As Integer, ByVal r1 As Integer, ByVal c2 As Integer, ByVal r2 As Integer, ByVal crossed As Boolean, ByVal what As String)
        Check(HasLine(lines, X(c1), Y(r1), X(c2), Y(r1)) AndAlso HasLine(lines, X(c2), Y(r1), X(c2), Y(r2)) AndAlso
              HasLine(lines, X(c2), Y(r2), X(c1), Y(r2)) AndAlso HasLine(lines, X(c1), Y(r2), X(c1), Y(r1)), what & ": no box")
        ' Both diagonals must be present when CROSSED is true. When it is false, the check fails
        ' only if both are present, so a single diagonal passes.
        Check(crossed = (HasLine(lines, X(c1), Y(r1), X(c2), Y(r2)) AndAlso HasLine(lines, X(c1), Y(r2), X(c2), Y(r1))), what & ": cross")
    End Sub

    Public Sub ShapesBecomeFiguresAtTheirPlaces()
        For Each book As String In {"図形.xlsx", "図形.xls"}
            Dim dir As String = NewFolder()
            ' Each book is built in its own folder, so both outputs can share the name 図形表.
            If book.EndsWith("x") Then XlsxShapes(dir) Else XlsShapes(dir)
            Dim outputs As String = Converted(dir, book)
            Dim drawn As List(Of Double()) = CellsTests.Lines(outputs)
            Check(HasLine(drawn, X(1), Y(1), X(3), Y(3)), book & ": line")
            Check(HasLine(drawn, X(4), Y(If(book.EndsWith("x"), 1, 3)), X(6), Y(If(book.EndsWith("x"), 3, 1))), book & ": second line")
            CheckBox(drawn, 7, 1, 9, 3, False, book & ": rectangle")
            CheckBox(drawn, 1, 4, 4, 6, False, book & ": text box")
            Check(Sxf(outputs & ".sfc", "text_string_feature").Single()(3) = "箱の文字", book & ": text box text")
            Dim circle As String() = Sxf(outputs & ".sfc", "circle_feature").Single()
            ' The circle is 12.7 mm across, so its radius is 6.35, and its centre lies 6.35 from
            ' X(8) and 6.35 from Y(4).
            Check(Near({Num(circle(4)), Num(circle(5)), Num(circle(6))}, {X(8) + 6.35, Y(4) - 6.35, 6.35}), book & ": circle")
            Dim ellipse As String() = Sxf(outputs & ".sfc", "polyline_feature").Last()
            Dim xs As Double() = ellipse(5).Trim("("c, ")"c).Split(","c).Select(AddressOf Num).ToArray()
            ' The ellipse is taken as the last polyline feature. Argument 5 is its parenthesised x
            ' list, which must hold 33 values reaching exactly from X(5) to X(7).
            Check(xs.Length = 33 AndAlso Near({xs.Min(), xs.Max()}, {X(5), X(7)}), book & ": ellipse")
            Dim arc As String() = Sxf(outputs & ".sfc", "ellipse_arc_feature").Single()
            ' The arc's anchor spans columns 1 to 3 and rows 7 to 9. The expected values take X(1)
            ' and Y(9) from two of its corners, X(3) - X(1) from its width, and 0 and 90 as the
            ' angles.
            Check(Near({Num(arc(4)), Num(arc(5)), Num(arc(6)), Num(arc(7)), Num(arc(10)), Num(arc(11))}, {X(1), Y(9), 25.4, X(3) - X(1), 0, 90}), book & ": arc")
            ' The path's x values 0, 50 and 100 map to columns 4, 5 and 6, and its y values 0 and
            ' 100 map to rows 7 and 9. This gives two strokes meeting at (X(5), Y(7)).
            Check(HasLine(drawn, X(4), Y(9), X(5), Y(7)) AndAlso HasLine(drawn, X(5), Y(7), X(6), Y(9)), book & ": freeform")
            CheckBox(drawn, 7, 7, 9, 9, False, book & ": picture")
            CheckBox(drawn, 1, 13, 3, 15, True, book & ": other kind")
            CheckBox(drawn, 4, 13, 6, 15, True, book & ": 11th figure")
            ' The lines checked above come to 28: two single lines, three plain boxes of four, two
            ' crossed boxes of six and two freeform strokes. So no other line may be drawn.
            Check(drawn.Count = 28, book & ": line count " & drawn.Count)
            Check(Output.Dxf(outputs & ".dxf", "LINE").Count = 28 AndAlso Output.Dxf(outputs & ".dxf", "CIRCLE").Count = 1 AndAlso Output.Dxf(outputs & ".dxf", "POLYLINE").Count >= 2, book & ": DXF entities")
        Next
    End Sub

    ''' <summary>Arcs in a square box 12.7 mm wide: Excel's default (top to right), the same
    ''' flipped across, and one from 0 to 90 degrees (right to bottom).</summary>
    Public Sub ArcsFollowTheirAnglesAndFlips()
        Dim dir As String = NewFolder()
        Books.Save(dir, "弧.xlsx",
            Sub(wb)
                Dim sh As ISheet = Grid(wb, "表", 12, 12)
                Dim dr As XSSFDrawing = CType(sh.CreateDrawingPatriarch(), XSSFDrawing)
                Dim n As Integer = 0
                Dim arc = Sub(c1 As Integer, r1 As Integer, adj As String, flipH As Boolean)
                              Dim a As XSSFClientAnchor = CType(dr.CreateAnchor(0, 0, 0, 0, c1, r1, c1 + 1, r1 + 1), XSSFClientAnchor)
                              a.Dx2 = 15 * 12700
                              Dim s As XSSFSimpleShape = dr.CreateSimpleShape(a)
                              s.ShapeType = NPOI.OpenXmlFormats.Dml.ST_ShapeType.arc
                              n += 1 : s.Name = "Arc " & n
                              s.SetLineStyleColor(0, 0, 0)
                              Dim sp = s.GetCTShape().spPr
                              If adj IsNot Nothing Then
                                  sp.prstGeom.avLst = New NPOI.OpenXmlFormats.Dml.CT_GeomGuideList With {.gd = New List(Of NPOI.OpenXmlFormats.Dml.CT_GeomGuide)}
                                  For Each v As String In adj.Split(","c)
                                      ' Guides are named adj1, adj2 and so on in order, since each
                                      ' name is taken from the count before its Add.
                                      sp.prstGeom.avLst.gd.Add(New NPOI.OpenXmlFormats.Dml.CT_GeomGuide With {.name = "adj" & (sp.prstGeom.avLst.gd.Count + 1), .fmla = "val " & v})
                                  Next
                              End If
                              sp.xfrm.flipH = flipH
                          End Sub
                arc(1, 1, Nothing, False)
                arc(4, 1, Nothing, True)
                ' DrawingML angles are in 60000ths of a degree, so "0,5400000" asks for 0 to 90
                ' degrees.
                arc(1, 4, "0,5400000", False)
            End Sub)
        Dim outputs As String = Converted(dir, "弧.xlsx")
        Dim first As String() = Sxf(outputs & ".sfc", "arc_feature").Single()
        ' Single requires exactly one arc_feature, so only the unflipped default arc may take that
        ' form.
        Check(Near({Num(first(4)), Num(first(5)), Num(first(6)), Num(first(8)), Num(first(9))}, {X(1), Y(2), 12.7, 0, 90}), "default arc: centre bottom-left, 0 to 90")
        Dim ends = Sxf(outputs & ".sfc", "polyline_feature").Select(Function(p)
                                                                        Dim xs As Double() = p(5).Trim("("c, ")"c).Split(","c).Select(AddressOf Num).ToArray()
                                                                        Dim ys As Double() = p(6).Trim("("c, ")"c).Split(","c).Select(AddressOf Num).ToArray()
                                                                        ' Each polyline is reduced to its first and last
                                                                        ' points, taken from the x list in argument 5 and
                                                                        ' the y list in argument 6.
                                                                        Return New Double() {xs.First(), ys.First(), xs.Last(), ys.Last()}
                                                                    End Function).ToList()
        Check(ends.Count = 2, "the later arcs are polylines")
        ' The ends are compared in order, so the flipped arc must start at X(4) + 12.7 on Y(1) and
        ' end at X(4) on Y(2). A reversed polyline fails.
        Check(Near(ends(0), {X(4) + 12.7, Y(1), X(4), Y(2)}), "flipped arc: from top to left")
        Check(Near(ends(1), {X(1), Y(5), X(1) + 12.7, Y(4)}), "0 to 90 degrees: from bottom to right")
    End Sub
End Module
