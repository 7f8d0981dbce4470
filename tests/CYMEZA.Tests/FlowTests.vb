Imports NPOI.SS.UserModel

''' <summary>The narrow text, the end question, cancel, closing and the overwrite warning: what a conversion asks and what it leaves.</summary>
Module FlowTests
    Function Has(ByVal dir As String, ByVal ParamArray names As String()) As Boolean
        ' True when every name exists in DIR, and also true when no names are given.
        Return names.All(Function(n) File.Exists(Path.Combine(dir, n)))
    End Function

    Function HasNone(ByVal dir As String, ByVal ParamArray names As String()) As Boolean
        ' True when none of the names exists; with no names it is also true.
        Return Not names.Any(Function(n) File.Exists(Path.Combine(dir, n)))
    End Function

    Public Sub NoKeepsTheWindowOpenAndClosingItDeletesTheTempFiles()
        Dim dir As String = NewFolder()
        TwoSheets(dir)
        TwoSheets(dir, "本.第2版.xls")
        Dim f As CYMEZA.TextLayoutForm = StartForm()
        OpenBook(f, dir, "本.xlsx")
        ' The single answer is No to the end question, so the window stays open.
        Convert(f, {DialogResult.No}, "一", "二")
        Check(Messages.Count = 1 AndAlso Messages(0).Contains("変換が完了しました") AndAlso Messages(0).Contains("プログラムを終了しますか？"), "end message: " & String.Join("|", Messages))
        ' Each output is the book name without its extension, followed by the sheet name. The temp
        ' files stay while the window is open.
        Check(Has(dir, "本一.sfc", "本一.dxf", "本二.sfc", "本二.dxf", "SXFTMP.tmp", "DXFTMP.tmp"), "outputs and temp files")
        Check(f.Visible AndAlso f.Enabled AndAlso f.Text3.Text = "" AndAlso f.Text4.Text = "", "window open and ready")
        ' Another book, whose name has a dot of its own, in the same window.
        OpenBook(f, dir, "本.第2版.xls")
        ' The temp files from the first conversion are still there, so an overwrite warning comes
        ' first and takes OK. The outputs keep the inner dot, as in 本.第2版二.sfc.
        Convert(f, {DialogResult.OK, DialogResult.No}, "二")
        Check(Has(dir, "本.第2版二.sfc", "本.第2版二.dxf"), "outputs of the second book")
        f.Close()
        Check(HasNone(dir, "SXFTMP.tmp", "DXFTMP.tmp"), "closing the window deletes the temp files")
    End Sub

    Public Sub YesDeletesTheTempFilesAndEnds()
        Dim dir As String = NewFolder()
        TwoSheets(dir)
        ' Answering Yes ends the program, so this runs in a child process, and only its exit code
        ' and the files it leaves can be checked.
        Check(RunChild("ConvertAndEnd", dir) = 0, "exit code")
        Check(Has(dir, "本一.sfc", "本一.dxf", "本二.sfc", "本二.dxf") AndAlso HasNone(dir, "SXFTMP.tmp", "DXFTMP.tmp"), "outputs kept, temp files deleted")
    End Sub

    Public Sub CancelStopsTheConversionAndEnds()
        Dim dir As String = NewFolder()
        TwoSheets(dir)
        Check(RunChild("CancelConversion", dir) = 0, "exit code")
        Check(HasNone(dir, "本二.sfc", "本二.dxf", "SXFTMP.tmp", "DXFTMP.tmp"), "second sheet not converted, temp files deleted")
    End Sub

    Public Sub NoSheetChosenEndsTheProgram()
        Dim dir As String = NewFolder()
        TwoSheets(dir)
        Check(RunChild("ConvertNothing", dir) = 0, "exit code")
        Check(HasNone(dir, "本一.sfc", "本一.dxf", "SXFTMP.tmp", "DXFTMP.tmp"), "nothing converted")
    End Sub

    Public Sub OverwriteWarningListsTheFilesAndOkGoesOn()
        Dim dir As String = NewFolder()
        TwoSheets(dir)
        Dim f As CYMEZA.TextLayoutForm = StartForm()
        OpenBook(f, dir, "本.xlsx")
        Convert(f, {DialogResult.No}, "一")
        ' With 本一.sfc gone, the second run's warning must list only the files that still exist.
        File.Delete(Path.Combine(dir, "本一.sfc"))
        Convert(f, {DialogResult.OK, DialogResult.No}, "一")
        Check(Messages.Count = 2 AndAlso Messages(0).EndsWith("が上書きされます!!"), "warning first: " & String.Join("|", Messages))
        For Each name As String In {"SXFTMP.tmp", "DXFTMP.tmp", "本一.dxf"}
            Check(Messages(0).Contains(name), name & " is not in the warning")
        Next
        Check(Not Messages(0).Contains("本一.sfc") AndAlso Has(dir, "本一.sfc"), "OK converts again")
    End Sub

    Public Sub NarrowTextMakesTextsNarrower()
        Dim widths As New List(Of Double)
        For Each narrow As Boolean In {False, True}
            ' ConvertBook's third argument switches on the narrow text. Argument 7 of the single
            ' text feature is taken as the text's width.
            Dim outputs As String = ConvertBook("細.xlsx", Sub(wb) Grid(wb, "表", 1, 1).GetRow(0).CreateCell(0).SetCellValue("ABC"), narrow)
            widths.Add(Num(Sxf(outputs & ".sfc", "text_string_feature").Single()(7)))
        Next
        ' The narrow width divided by the plain width must lie within 0.05 of 0.78, that is,
        ' between 0.73 and 0.83.
        Check(Math.Abs(widths(1) / widths(0) - 0.78) < 0.05, "細尺 width ratio: " & widths(1) & " / " & widths(0))
    End Sub
End Module
