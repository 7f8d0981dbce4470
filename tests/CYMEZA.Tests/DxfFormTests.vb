''' <summary>The DXF's form, chosen by 参照.DXF in the start folder.</summary>
Module DxfFormTests
    ''' <summary>Converts a sheet with a bordered, written cell and a rectangle, the program started in START.</summary>
    Function ConvertFrom(ByVal start As String) As String
        Dim saved As String = Directory.GetCurrentDirectory()
        ' The current directory is the start folder that the program searches for 参照.DXF, so it is
        ' switched before converting. The Finally restores it even when the conversion throws, so
        ' later tests start from the same place.
        Directory.SetCurrentDirectory(start)
        Try
            Return ConvertBook("型.xlsx",
                Sub(wb)
                    Dim sh As NPOI.SS.UserModel.ISheet = Grid(wb, "表", 3, 3)
                    CellRuleTests.Box(sh, 1, 1)
                    sh.GetRow(1).GetCell(1).SetCellValue("文字")
                    Dim dr As NPOI.XSSF.UserModel.XSSFDrawing = CType(sh.CreateDrawingPatriarch(), NPOI.XSSF.UserModel.XSSFDrawing)
                    ' The anchor runs from column 0, row 0 to column 1, row 1 with no offsets, so
                    ' the rectangle covers exactly the top-left cell.
                    Dim box As NPOI.XSSF.UserModel.XSSFSimpleShape = dr.CreateSimpleShape(CType(dr.CreateAnchor(0, 0, 0, 0, 0, 0, 1, 1), NPOI.XSSF.UserModel.XSSFClientAnchor))
                    box.ShapeType = NPOI.OpenXmlFormats.Dml.ST_ShapeType.rect : box.Name = "Rectangle 1" : box.SetLineStyleColor(0, 0, 0)
                End Sub) & ".dxf"
        Finally
            Directory.SetCurrentDirectory(saved)
        End Try
    End Function

    Function Pairs(ByVal file As String) As List(Of KeyValuePair(Of Integer, String))
        Dim l As String() = IO.File.ReadAllLines(file)
        ' Lines pair up as a group code followed by its value. Integer division drops an odd last
        ' line, and a code line that is not a number makes CInt throw.
        Return Enumerable.Range(0, l.Length \ 2).Select(Function(i) New KeyValuePair(Of Integer, String)(CInt(l(2 * i).Trim()), l(2 * i + 1).Trim())).ToList()
    End Function

    Function After(ByVal p As List(Of KeyValuePair(Of Integer, String)), ByVal name As String, Optional ByVal n As Integer = 1) As String
        ' Returns the value n pairs after the first pair whose value is NAME. For "$EXTMAX", n = 1
        ' gives the next pair's value and n = 2 the one after it. If NAME is absent, FindIndex
        ' gives -1, so n = 1 returns the first pair.
        Return p(p.FindIndex(Function(kv) kv.Value = name) + n).Value
    End Function

    Public Sub WithoutTemplateTheDxfIsR12()
        Dim p = Pairs(ConvertFrom(NewFolder()))
        ' Group code 5 carries handles in DXF, so no pair may use that code.
        Check(Not p.Any(Function(kv) kv.Value = "$HANDSEED" OrElse kv.Value = "AcDbEntity" OrElse kv.Key = 5), "no handles or subclass markers")
        Check(After(p, "$EXTMAX") = "420" AndAlso After(p, "$EXTMAX", 2) = "297", "extents of the paper")
        Check(p.Where(Function(kv) kv.Key = 0 AndAlso kv.Value = "LINE").Count() = 8 AndAlso p.Any(Function(kv) kv.Key = 0 AndAlso kv.Value = "TEXT"), "entities")
        Check(p.Last().Value = "EOF", "ends with EOF")
    End Sub

    Public Sub WithTemplateTheDxfIs2000()
        Dim start As String = NewFolder()
        IO.File.Copy(Path.Combine(Path.GetDirectoryName(GetType(CYMEZA.Form1).Assembly.Location), "参照.DXF"), Path.Combine(start, "参照.DXF"))
        Dim p = Pairs(ConvertFrom(start))
        Check(After(p, "$ACADVER") = "AC1015", "the template's header")
        Check(After(p, "$EXTMAX") = "420" AndAlso After(p, "$EXTMAX", 2) = "297" AndAlso After(p, "$LIMMAX") = "420" AndAlso After(p, "$LTSCALE") = "5", "extents, limits and scale")
        ' Takes everything from the ENTITIES name to the end of the file, so handles in any later
        ' section also count in ids.
        Dim entities = p.Skip(p.FindIndex(Function(kv) kv.Value = "ENTITIES")).ToList()
        Dim ids As Integer() = entities.Where(Function(kv) kv.Key = 5).Select(Function(kv) System.Convert.ToInt32(kv.Value, 16)).ToArray()
        Check(ids.Length = 9 AndAlso ids.SequenceEqual(Enumerable.Range(&H81, 9)), "entity handles after the seed: " & String.Join(",", ids))
        ' Nine handles from 0x81 to 0x89 leave the seed at 0x80 + 10 = 0x8A. Hex gives "8A" in
        ' upper case, and the file's value must match that string exactly.
        Check(After(p, "$HANDSEED") = Hex(&H80 + 10), "the seed past the entities")
        Check(entities.Where(Function(kv) kv.Value = "AcDbEntity").Count() = 9 AndAlso entities.Where(Function(kv) kv.Value = "AcDbLine").Count() = 8 AndAlso entities.Any(Function(kv) kv.Value = "AcDbText") AndAlso entities.Any(Function(kv) kv.Key = 370), "subclass markers and line weights")
        Check(p.Any(Function(kv) kv.Key = 2 AndAlso kv.Value = "LAYER18") AndAlso p.Any(Function(kv) kv.Key = 2 AndAlso kv.Value = "HIDDEN2") AndAlso p.Any(Function(kv) kv.Key = 2 AndAlso kv.Value = "TEXTSTYLE1"), "the template's tables, renamed")
        ' The offsets count pairs after the TEXTSTYLE2 name pair, so they hold only while that
        ' table entry keeps its pairs in this order.
        Check(After(p, "TEXTSTYLE2", 7) = "MS Mincho.ttf" AndAlso After(p, "TEXTSTYLE2", 10) = "MS Mincho", "TEXTSTYLE2 takes the second font")
        Check(p.Last().Value = "EOF", "ends with EOF")
    End Sub
End Module
