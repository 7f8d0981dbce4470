Imports NPOI.SS.UserModel

''' <summary>Writes the workbooks that the tests open: .xlsx through XSSF, .xls through HSSF.</summary>
Module Books
    Function Save(ByVal dir As String, ByVal name As String, ByVal fill As Action(Of IWorkbook)) As String
        Dim wb As IWorkbook
        If name.EndsWith(".xls") Then wb = New NPOI.HSSF.UserModel.HSSFWorkbook() Else wb = New NPOI.XSSF.UserModel.XSSFWorkbook()
        fill(wb)
        Dim p As String = Path.Combine(dir, name)
        Using s As New FileStream(p, FileMode.Create)
            wb.Write(s)
        End Using
        Return p
    End Function
End Module
