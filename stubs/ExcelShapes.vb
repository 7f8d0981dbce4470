' Part of the Excel stand-in (see Excel.vb): a sheet's drawing objects with Excel's meanings
' (points from the sheet's top-left corner, MsoAutoShapeType, MsoLineDashStyle, MsoArrowhead*,
' MsoTriState -1/0, XlHAlign/XlVAlign/XlOrientation for text). .xlsx drawings are read from the
' drawing part that NPOI opens, .xls drawings through NPOI's HSSF shapes.
Imports System.Xml.Linq
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports NPOI.HSSF.UserModel

Namespace Excel

    Public Class Shapes
        Private ReadOnly _list As New List(Of Shape)
        Private Shared ReadOnly A As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
        Private Shared ReadOnly D As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing"

        Friend Sub New(ByVal ws As Worksheet)
            If TypeOf ws.Sheet Is XSSFSheet Then
                Dim drawing As XSSFDrawing = CType(ws.Sheet, XSSFSheet).GetDrawingPatriarch()
                If drawing Is Nothing Then Return
                Dim xml As XDocument
                Using s As IO.Stream = drawing.GetPackagePart().GetInputStream()
                    xml = XDocument.Load(s)
                End Using
                For Each anchor As XElement In xml.Root.Elements()
                    Dim el As XElement = anchor.Elements().FirstOrDefault(Function(e) {"sp", "cxnSp", "pic", "grpSp", "graphicFrame"}.Contains(e.Name.LocalName))
                    If el IsNot Nothing Then _list.Add(FromXml(ws, anchor, el))
                Next
            Else
                Dim patriarch As HSSFPatriarch = CType(ws.Sheet, HSSFSheet).DrawingPatriarch
                If patriarch Is Nothing Then Return
                For Each s As HSSFShape In patriarch.Children
                    ' Cell comments are left out here, while Excel's Shapes collection also lists
                    ' them as comment shapes.
                    If TypeOf s IsNot HSSFComment Then _list.Add(FromHssf(ws, s))
                Next
            End If
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        ''' <summary>Index from 1.</summary>
        Public Function Item(ByVal Index As Object) As Shape
            ' Only a number works as Index in this stub, since a shape's name fails the CInt
            ' conversion. Excel's Shapes.Item also takes a shape name.
            Return _list(CInt(Index) - 1)
        End Function

        ' Excel's names for what a file leaves unnamed, by kind.
        Private Function DefaultName(ByVal given As String, ByVal kind As String) As String
            If String.IsNullOrEmpty(given) Then Return kind & " " & (_list.Count + 1)
            Return given
        End Function

        Private Shared Function Emu(ByVal e As XElement, ByVal name As String, ByVal dflt As Double) As Double
            Dim a As XAttribute = e?.Attribute(name)
            Return If(a Is Nothing, dflt, CDbl(a.Value))
        End Function

        Private Shared Function Rgb(ByVal fill As XElement) As Integer
            Dim c As String = fill?.Element(A + "srgbClr")?.Attribute("val")?.Value
            If c Is Nothing Then Return 0
            Dim v As Integer = Convert.ToInt32(c, 16)
            Return (v >> 16) + (v And &HFF00) + ((v And &HFF) << 16)
        End Function

        Private Function FromXml(ByVal ws As Worksheet, ByVal anchor As XElement, ByVal el As XElement) As Shape
            Dim s As New Shape()
            ' Position: two cells, one cell and a size, or an absolute place.
            Dim fromEl As XElement = anchor.Element(D + "from"), ext As XElement = anchor.Element(D + "ext")
            If fromEl IsNot Nothing Then
                s.Left = CellX(ws, fromEl) : s.Top = CellY(ws, fromEl)
            Else
                s.Left = Emu(anchor.Element(D + "pos"), "x", 0) / 12700 : s.Top = Emu(anchor.Element(D + "pos"), "y", 0) / 12700
            End If
            If anchor.Element(D + "to") IsNot Nothing Then
                s.Width = CellX(ws, anchor.Element(D + "to")) - s.Left : s.Height = CellY(ws, anchor.Element(D + "to")) - s.Top
            Else
                s.Width = Emu(ext, "cx", 0) / 12700 : s.Height = Emu(ext, "cy", 0) / 12700
            End If
            Dim kind As String = el.Name.LocalName
            Dim spPr As XElement = el.Element(D + "spPr")
            If spPr Is Nothing Then spPr = el.Element(D + "grpSpPr")
            Dim xfrm As XElement = spPr?.Element(A + "xfrm")
            s.Rotation = Emu(xfrm, "rot", 0) / 60000
            s.HorizontalFlip = If(xfrm?.Attribute("flipH")?.Value = "1", -1, 0)
            s.VerticalFlip = If(xfrm?.Attribute("flipV")?.Value = "1", -1, 0)
            Dim prst As String = spPr?.Element(A + "prstGeom")?.Attribute("prst")?.Value
            Dim style As XElement = el.Element(D + "style")
            ' Kind and name.
            Select Case kind
                Case "sp"
                    If spPr?.Element(A + "custGeom") IsNot Nothing Then
                        s.AutoShapeType = -2 : s.Name = "Freeform"
                    ElseIf prst = "line" Then
                        s.AutoShapeType = -2 : s.Name = "Line"
                    Else
                        Dim i As Integer = Array.IndexOf(Presets, prst)
                        s.AutoShapeType = If(i >= 0, PresetTypes(i), 138)
                        s.Name = If(el.Element(D + "nvSpPr")?.Element(D + "cNvSpPr")?.Attribute("txBox")?.Value = "1", "TextBox", If(i >= 0, PresetNames(i), "AutoShape"))
                    End If
                Case "cxnSp"
                    s.AutoShapeType = -2 : s.Name = If(prst Is Nothing OrElse prst.StartsWith("straight") OrElse prst = "line", "Straight Connector", "Elbow Connector")
                    s.ConnectorType = If(s.Name.StartsWith("Straight"), 1, If(prst IsNot Nothing AndAlso prst.StartsWith("curved"), 3, 2))
                Case "pic" : s.AutoShapeType = -2 : s.Name = "Picture"
                Case Else : s.AutoShapeType = -2 : s.Name = "Group"
            End Select
            s.Name = DefaultName(el.Descendants(D + "cNvPr").FirstOrDefault()?.Attribute("name")?.Value, s.Name)
            ' Line: an explicit one, else the style's.
            Dim ln As XElement = spPr?.Element(A + "ln")
            s.Line.Visible = If(ln?.Element(A + "noFill") IsNot Nothing OrElse (ln Is Nothing AndAlso Emu(style?.Element(A + "lnRef"), "idx", 0) = 0), 0, -1)
            s.Line.Weight = Emu(ln, "w", 9525) / 12700
            s.Line.ForeColor.RGB = Rgb(ln?.Element(A + "solidFill"))
            Dim dash As String = ln?.Element(A + "prstDash")?.Attribute("val")?.Value
            s.Line.DashStyle = {1, 3, 4, 7, 5, 8, 9, 10, 11, 12, 6}(Math.Max(0, Array.IndexOf({"solid", "dot", "dash", "lgDash", "dashDot", "lgDashDot", "lgDashDotDot", "sysDash", "sysDot", "sysDashDot", "sysDashDotDot"}, dash)))
            Arrow(ln?.Element(A + "headEnd"), s.Line.BeginArrowheadStyle, s.Line.BeginArrowheadLength, s.Line.BeginArrowheadWidth)
            Arrow(ln?.Element(A + "tailEnd"), s.Line.EndArrowheadStyle, s.Line.EndArrowheadLength, s.Line.EndArrowheadWidth)
            ' Fill: an explicit one, else the style's.
            Dim solid As XElement = spPr?.Element(A + "solidFill")
            s.Fill.Visible = If(spPr?.Element(A + "noFill") IsNot Nothing OrElse (solid Is Nothing AndAlso Emu(style?.Element(A + "fillRef"), "idx", 0) = 0), 0, -1)
            s.Fill.ForeColor.RGB = Rgb(solid)
            s.Fill.Transparency = 1 - Emu(solid?.Element(A + "srgbClr")?.Element(A + "alpha"), "val", 100000) / 100000
            ' Adjustments: angles in degrees (-180 to 180) for an arc, fractions otherwise.
            For Each gd As XElement In If(spPr?.Element(A + "prstGeom")?.Element(A + "avLst")?.Elements(A + "gd"), Enumerable.Empty(Of XElement)())
                Dim v As Double = CDbl(gd.Attribute("fmla").Value.Replace("val ", ""))
                If prst = "arc" Then v = v / 60000 : If v > 180 Then v -= 360
                s.Adjustments.Values.Add(If(prst = "arc", v, v / 100000))
            Next
            If prst = "arc" AndAlso s.Adjustments.Values.Count = 0 Then s.Adjustments.Values.AddRange({-90.0, 0.0})
            ReadPath(s, spPr?.Element(A + "custGeom"))
            ReadText(s, el.Element(D + "txBody"), ws.Parent.Book)
            Return s
        End Function

        Private Shared ReadOnly Presets As String() = {"rect", "parallelogram", "trapezoid", "diamond", "roundRect", "octagon", "triangle", "rtTriangle", "ellipse", "hexagon", "plus", "pentagon", "can", "cube", "bevel", "foldedCorner", "smileyFace", "donut", "noSmoking", "blockArc", "heart", "lightningBolt", "sun", "moon", "arc"}
        Private Shared ReadOnly PresetTypes As Integer() = Enumerable.Range(1, 25).ToArray()
        Private Shared ReadOnly PresetNames As String() = {"Rectangle", "Parallelogram", "Trapezoid", "Diamond", "Rounded Rectangle", "Octagon", "Isosceles Triangle", "Right Triangle", "Oval", "Hexagon", "Cross", "Regular Pentagon", "Can", "Cube", "Bevel", "Folded Corner", "Smiley Face", "Donut", "No Symbol", "Block Arc", "Heart", "Lightning Bolt", "Sun", "Moon", "Arc"}

        ''' <summary>MsoArrowheadStyle (none 1, triangle 2, open 3, stealth 4, diamond 5, oval 6),
        ''' MsoArrowheadLength and MsoArrowheadWidth (short or narrow 1, medium 2, long or wide 3).</summary>
        Private Shared Sub Arrow(ByVal e As XElement, ByRef style As Integer, ByRef length As Integer, ByRef width As Integer)
            style = 1 + Math.Max(0, Array.IndexOf({"none", "triangle", "arrow", "stealth", "diamond", "oval"}, e?.Attribute("type")?.Value))
            length = 2 + Array.IndexOf({"sm", "med", "lg"}, If(e?.Attribute("len")?.Value, "med")) - 1
            width = 2 + Array.IndexOf({"sm", "med", "lg"}, If(e?.Attribute("w")?.Value, "med")) - 1
        End Sub

        ''' <summary>Nodes of a freeform path, in points from the sheet's corner: a line node
        ''' (segment 0) for each move and line, three curve nodes (segment 1) for each Bezier, and
        ''' the first again where the path closes.</summary>
        Private Shared Sub ReadPath(ByVal s As Shape, ByVal geom As XElement)
            Dim path As XElement = geom?.Element(A + "pathLst")?.Element(A + "path")
            If path Is Nothing Then Return
            Dim w As Double = Emu(path, "w", 1), h As Double = Emu(path, "h", 1)
            Dim first As ShapeNode = Nothing
            For Each cmd As XElement In path.Elements()
                If cmd.Name.LocalName = "close" Then
                    If first IsNot Nothing Then s.Nodes.List.Add(New ShapeNode(first.X, first.Y, 0))
                    Continue For
                End If
                Dim seg As Integer = If(cmd.Name.LocalName = "cubicBezTo", 1, 0)
                For Each pt As XElement In cmd.Elements(A + "pt")
                    Dim node As New ShapeNode(s.Left + Emu(pt, "x", 0) / w * s.Width, s.Top + Emu(pt, "y", 0) / h * s.Height, seg)
                    If first Is Nothing Then first = node
                    s.Nodes.List.Add(node)
                Next
                s.ConnectionSiteCount += 1
            Next
            Dim sites As Integer = If(geom.Element(A + "cxnLst")?.Elements(A + "cxn").Count(), 0)
            If sites > 0 Then s.ConnectionSiteCount = sites
        End Sub

        Private Shared Sub ReadText(ByVal s As Shape, ByVal body As XElement, ByVal book As IWorkbook)
            Dim f As Font = s.TextFrame.Characters.Font
            f.Name = book.GetFontAt(0).FontName : f.Size = 11
            If body Is Nothing Then Return
            s.TextFrame.Characters.Text = String.Join(vbLf, body.Elements(A + "p").Select(Function(p) String.Concat(p.Descendants(A + "t").Select(Function(t) t.Value))))
            Dim rPr As XElement = body.Descendants(A + "rPr").FirstOrDefault()
            If rPr IsNot Nothing Then
                f.Size = Emu(rPr, "sz", 1100) / 100
                f.Bold = rPr.Attribute("b")?.Value = "1"
                f.Italic = rPr.Attribute("i")?.Value = "1"
                f.Strike = If(rPr.Attribute("strike")?.Value, "noStrike") <> "noStrike"
                f.UnderlineStyle = If(If(rPr.Attribute("u")?.Value, "none") = "none", -4142, 2)
                f.RgbColor = Rgb(rPr.Element(A + "solidFill"))
                Dim face As String = If(rPr.Element(A + "ea")?.Attribute("typeface")?.Value, rPr.Element(A + "latin")?.Attribute("typeface")?.Value)
                If face IsNot Nothing AndAlso Not face.StartsWith("+") Then f.Name = face
            End If
            Dim algn As String = body.Element(A + "p")?.Element(A + "pPr")?.Attribute("algn")?.Value
            s.TextFrame.HorizontalAlignment = {-4131, -4108, -4152, -4130, -4117}(Math.Max(0, Array.IndexOf({"l", "ctr", "r", "just", "dist"}, algn)))
            Dim pr As XElement = body.Element(A + "bodyPr")
            s.TextFrame.VerticalAlignment = {-4160, -4108, -4107, -4130, -4117}(Math.Max(0, Array.IndexOf({"t", "ctr", "b", "just", "dist"}, pr?.Attribute("anchor")?.Value)))
            s.TextFrame.Orientation = {-4128, -4170, -4171, -4166, -4166}(Math.Max(0, Array.IndexOf({"horz", "vert", "vert270", "eaVert", "wordArtVert"}, pr?.Attribute("vert")?.Value)))
            s.TextFrame.MarginLeft = Emu(pr, "lIns", 91440) / 12700 : s.TextFrame.MarginRight = Emu(pr, "rIns", 91440) / 12700
            s.TextFrame.MarginTop = Emu(pr, "tIns", 45720) / 12700 : s.TextFrame.MarginBottom = Emu(pr, "bIns", 45720) / 12700
        End Sub

        Private Shared Function CellX(ByVal ws As Worksheet, ByVal e As XElement) As Double
            Return ws.ColumnLeft(CInt(e.Element(D + "col").Value)) + CDbl(e.Element(D + "colOff").Value) / 12700
        End Function

        Private Shared Function CellY(ByVal ws As Worksheet, ByVal e As XElement) As Double
            Return ws.RowTop(CInt(e.Element(D + "row").Value)) + CDbl(e.Element(D + "rowOff").Value) / 12700
        End Function

        Private Function FromHssf(ByVal ws As Worksheet, ByVal h As HSSFShape) As Shape
            Dim s As New Shape()
            Dim a As HSSFClientAnchor = CType(h.Anchor, HSSFClientAnchor)
            ' Offsets are 1/1024 of the anchor's column and 1/256 of its row.
            Dim x1 As Double = ws.ColumnLeft(a.Col1) + ws.ColumnPoints(a.Col1) * a.Dx1 / 1024
            Dim x2 As Double = ws.ColumnLeft(a.Col2) + ws.ColumnPoints(a.Col2) * a.Dx2 / 1024
            Dim y1 As Double = ws.RowTop(a.Row1) + ws.RowPoints(a.Row1) * a.Dy1 / 256
            Dim y2 As Double = ws.RowTop(a.Row2) + ws.RowPoints(a.Row2) * a.Dy2 / 256
            s.Left = x1 : s.Top = y1 : s.Width = x2 - x1 : s.Height = y2 - y1
            s.Rotation = h.RotationDegree
            s.HorizontalFlip = If(a.IsHorizontallyFlipped OrElse h.IsFlipHorizontal, -1, 0)
            s.VerticalFlip = If(a.IsVerticallyFlipped OrElse h.IsFlipVertical, -1, 0)
            Dim kind As String = "AutoShape"
            s.AutoShapeType = 138
            If TypeOf h Is HSSFPolygon Then
                kind = "Freeform" : s.AutoShapeType = -2
                Dim p As HSSFPolygon = CType(h, HSSFPolygon)
                For i As Integer = 0 To p.XPoints.Length - 1
                    s.Nodes.List.Add(New ShapeNode(s.Left + p.XPoints(i) / p.DrawAreaWidth * s.Width, s.Top + p.YPoints(i) / p.DrawAreaHeight * s.Height, 0))
                Next
                s.ConnectionSiteCount = p.XPoints.Length
            ElseIf TypeOf h Is HSSFPicture Then
                kind = "Picture" : s.AutoShapeType = -2
            ElseIf TypeOf h Is HSSFTextbox Then
                kind = "TextBox" : s.AutoShapeType = 1
                Dim t As HSSFTextbox = CType(h, HSSFTextbox)
                s.TextFrame.HorizontalAlignment = {-4131, -4108, -4152, -4130}(CInt(t.HorizontalAlignment))
                s.TextFrame.VerticalAlignment = {-4160, -4108, -4107, -4130}(CInt(t.VerticalAlignment))
                s.TextFrame.MarginLeft = t.MarginLeft / 12700 : s.TextFrame.MarginRight = t.MarginRight / 12700
                s.TextFrame.MarginTop = t.MarginTop / 12700 : s.TextFrame.MarginBottom = t.MarginBottom / 12700
            ElseIf TypeOf h Is HSSFSimpleShape Then
                Select Case CType(h, HSSFSimpleShape).ShapeType
                    Case HSSFSimpleShape.OBJECT_TYPE_LINE : kind = "Line" : s.AutoShapeType = -2
                    Case HSSFSimpleShape.OBJECT_TYPE_RECTANGLE : kind = "Rectangle" : s.AutoShapeType = 1
                    Case HSSFSimpleShape.OBJECT_TYPE_OVAL : kind = "Oval" : s.AutoShapeType = 9
                    Case HSSFSimpleShape.OBJECT_TYPE_ARC : kind = "Arc" : s.AutoShapeType = 25 : s.Adjustments.Values.AddRange({-90.0, 0.0})
                End Select
            Else
                kind = "Group" : s.AutoShapeType = -2
            End If
            s.Name = DefaultName(h.ShapeName, kind)
            ' Line style: NPOI's LineStyle follows the escher numbers (none -1, solid 0, ...).
            Dim ls As Integer = CInt(h.LineStyle)
            s.Line.Visible = If(ls < 0, 0, -1)
            s.Line.DashStyle = {1, 10, 11, 12, 6, 3, 4, 7, 5, 8, 9}(Math.Max(0, Math.Min(10, ls)))
            s.Line.Weight = h.LineWidth / 12700
            s.Line.ForeColor.RGB = Escher(h.LineStyleColor)
            s.Fill.Visible = If(h.IsNoFill, 0, -1)
            s.Fill.ForeColor.RGB = Escher(h.FillColor)
            ' Text of text boxes and of drawn shapes.
            Dim f As Font = s.TextFrame.Characters.Font
            f.Name = ws.Parent.Book.GetFontAt(0).FontName : f.Size = 11
            Dim rich As HSSFRichTextString = Nothing
            Try
                rich = CType(CType(h, HSSFSimpleShape).String, HSSFRichTextString)
            Catch ex As Exception When TypeOf ex Is NullReferenceException OrElse TypeOf ex Is InvalidCastException
                ' A shape that keeps no text record holds no text.
            End Try
            If rich IsNot Nothing Then
                s.TextFrame.Characters.Text = rich.String
                If rich.NumFormattingRuns > 0 Then
                    Dim font As IFont = ws.Parent.Book.GetFontAt(rich.GetFontOfFormattingRun(0))
                    f.Name = font.FontName : f.Size = font.FontHeightInPoints
                    f.Bold = font.IsBold : f.Italic = font.IsItalic : f.Strike = font.IsStrikeout
                    f.UnderlineStyle = If(font.Underline = FontUnderlineType.None, -4142, 2)
                    f.RgbColor = Colors.Indexed(ws.Parent.Book, font.Color)
                End If
            End If
            Return s
        End Function

        ''' <summary>An escher colour is already red + 256 x green + 65536 x blue; a set high byte
        ''' names a system or palette colour, taken as automatic.</summary>
        Private Shared Function Escher(ByVal c As Integer) As Integer
            Return If((c And &HFF000000) <> 0, 0, c)
        End Function
    End Class

    Public Class Shape
        Public Property Name As String
        ''' <summary>
        ''' Left, Top, Width and Height can be set, but here that only changes this object. In
        ''' Excel, setting them moves or resizes the drawn shape.
        ''' </summary>
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property Rotation As Double
        Public Property HorizontalFlip As Integer
        Public Property VerticalFlip As Integer
        Public Property AutoShapeType As Integer
        Public Property ConnectionSiteCount As Integer
        Friend ConnectorType As Integer
        Public ReadOnly Property Line As New LineFormat
        Public ReadOnly Property Fill As New FillFormat
        Public ReadOnly Property Nodes As New ShapeNodes
        Public ReadOnly Property Adjustments As New Adjustments
        Public ReadOnly Property TextFrame As New TextFrame

        ''' <summary>Only a connector has one, as in Excel.</summary>
        Public ReadOnly Property ConnectorFormat As ConnectorFormat
            Get
                If ConnectorType = 0 Then Throw New InvalidOperationException("This member can only be accessed for a connector shape.")
                Return New ConnectorFormat With {.Type = ConnectorType}
            End Get
        End Property
    End Class

    Public Class ColorFormat
        Public Property RGB As Integer
    End Class

    Public Class LineFormat
        Public Property Visible As Integer
        Public Property DashStyle As Integer
        ''' <summary>Points.</summary>
        Public Property Weight As Double
        Public ReadOnly Property ForeColor As New ColorFormat
        Public Property BeginArrowheadStyle As Integer = 1
        Public Property BeginArrowheadLength As Integer = 2
        Public Property BeginArrowheadWidth As Integer = 2
        Public Property EndArrowheadStyle As Integer = 1
        Public Property EndArrowheadLength As Integer = 2
        Public Property EndArrowheadWidth As Integer = 2
    End Class

    Public Class FillFormat
        Public Property Visible As Integer
        Public ReadOnly Property ForeColor As New ColorFormat
        Public Property Transparency As Double
    End Class

    Public Class ConnectorFormat
        ''' <summary>MsoConnectorType: straight 1, elbow 2, curve 3.</summary>
        Public Property Type As Integer
    End Class

    Public Class Adjustments
        Friend ReadOnly Values As New List(Of Double)

        ''' <summary>Index from 1.</summary>
        Public Function Item(ByVal Index As Integer) As Double
            Return Values(Index - 1)
        End Function
    End Class

    Public Class ShapeNodes
        Implements IEnumerable
        Friend ReadOnly List As New List(Of ShapeNode)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class ShapeNode
        Friend ReadOnly X, Y As Double

        Friend Sub New(ByVal x As Double, ByVal y As Double, ByVal segment As Integer)
            Me.X = x : Me.Y = y : SegmentType = segment
        End Sub

        ''' <summary>MsoSegmentType: line 0, curve 1.</summary>
        Public ReadOnly Property SegmentType As Integer

        ''' <summary>A 1 x 2 array from (1, 1): x and y in points.</summary>
        Public ReadOnly Property Points As Single(,)
            Get
                Dim p As Array = Array.CreateInstance(GetType(Single), {1, 2}, {1, 1})
                p.SetValue(CSng(X), 1, 1)
                p.SetValue(CSng(Y), 1, 2)
                Return CType(p, Single(,))
            End Get
        End Property
    End Class

    Public Class TextFrame
        ''' <summary>
        ''' Characters takes no start or length here, so it always covers the whole text. Excel's
        ''' TextFrame.Characters takes an optional Start and Length to pick part of it.
        ''' </summary>
        Public ReadOnly Property Characters As New Characters
        Public Property HorizontalAlignment As Integer = -4131
        Public Property VerticalAlignment As Integer = -4160
        Public Property Orientation As Integer = -4128
        Public Property MarginLeft As Double
        Public Property MarginRight As Double
        Public Property MarginTop As Double
        Public Property MarginBottom As Double
    End Class

    Public Class Characters
        Public Property Text As String = ""
        Public ReadOnly Property Font As New Font(Nothing, Nothing)
    End Class

End Namespace
