Imports NPOI.SS.UserModel

''' <summary>
''' Checks the window as it first opens, then how the folder, file and sheet lists fill as a folder
''' and a workbook are picked.
''' </summary>
Module StartTests
    ''' <summary>The free edition opens with its limits halved, since July 2014 is past.</summary>
    Public Sub WindowOpensAsExpiredFreeEdition()
        Dim f As CYMEZA.TextLayoutForm = StartForm()
        Check(f.Text = "エクセル to SXF VB2010 フリー版Ver4.3", "title: " & f.Text)
        Check(f.Label9.Text.Contains("10列ｘ10行ｘ10文字に制限されました"), "Label9: " & f.Label9.Text)
        Check(f.Label9.ForeColor = System.Drawing.Color.Red, "Label9 is not red")
        Check(f.Label6.Text.Contains("それ以降は制限値が半減します"), "Label6: " & f.Label6.Text)
        ' Text1 and Text2 start at 3 and 1, the values the check message calls paper and scale.
        Check(f.Text1.Text = "3" AndAlso f.Text2.Text = "1", "paper and scale: " & f.Text1.Text & " " & f.Text2.Text)
    End Sub

    ''' <summary>Jobs 2 and 3: a folder lists its workbooks, and a workbook lists its sheets.</summary>
    Public Sub FolderListsBooksAndBookListsSheets()
        Dim dir As String = NewFolder()
        Books.Save(dir, "表.xlsx", Sub(wb)
                                      wb.CreateSheet("平面図")
                                      wb.CreateSheet("Sheet2")
                                  End Sub)
        Books.Save(dir, "old.xls", Sub(wb) wb.CreateSheet("一覧"))
        ' A text file in the same folder must not appear among the workbooks.
        File.WriteAllText(Path.Combine(dir, "memo.txt"), "")
        Dim f As CYMEZA.TextLayoutForm = StartForm()
        f.Dir1.Path = dir
        ' Both .xls and .xlsx books are listed, and the expected order is old.xls before 表.xlsx.
        Check(String.Join(",", f.File1.Items.Cast(Of String)()) = "old.xls,表.xlsx", "File1 lists the workbooks only")
        OpenBook(f, dir, "表.xlsx")
        Check(String.Join(",", f.List1.Items.Cast(Of String)()) = "平面図,Sheet2", "xlsx sheets")
        Check(f.List1.SelectionMode = SelectionMode.MultiExtended, "several sheets can be chosen")
        ' Opening a second book replaces the sheet list rather than adding to it.
        OpenBook(f, dir, "old.xls")
        Check(String.Join(",", f.List1.Items.Cast(Of String)()) = "一覧", "xls sheets")
    End Sub
End Module
