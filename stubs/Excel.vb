' Stand-in for Microsoft Excel's automation object model (ProgId "Excel.Application"), which this
' machine does not have. It keeps Excel's meanings (1-based indexes, points, "$A$1" addresses,
' the XL* and mso values) and reads the workbook through NPOI. Only the members that the program
' calls are here.
Imports System.IO
Imports System.Runtime.InteropServices
Imports NPOI.SS.UserModel

Namespace Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly _workbooks As New Workbooks(Me)

        ''' <summary>Excel 2010.</summary>
        Public ReadOnly Property Version As String = "14.0"
        Public Property DisplayAlerts As Boolean = True
        ''' <summary>Japanese Excel's standard font.</summary>
        Public ReadOnly Property StandardFont As String = "ＭＳ Ｐゴシック"
        Public ReadOnly Property StandardFontSize As Double = 11

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return _workbooks
            End Get
        End Property

        ''' <summary>The sheets of the active (last opened) workbook.</summary>
        Public ReadOnly Property Sheets As Sheets
            Get
                Return _workbooks.Active.Worksheets
            End Get
        End Property

        ''' <summary>Closes every workbook without saving and ends Excel: a later Open fails, as the
        ''' real Excel, once quit, no longer answers.</summary>
        Public Sub Quit()
            _workbooks.Close()
            _workbooks.HasQuit = True
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly _books As New List(Of Workbook)
        Friend ReadOnly Application As Application
        Friend HasQuit As Boolean

        Friend Sub New(ByVal app As Application)
            Application = app
        End Sub

        Friend ReadOnly Property Active As Workbook
            Get
                Return _books(_books.Count - 1)
            End Get
        End Property

        ''' <summary>Reads an .xls or .xlsx file; the stand-in never writes it back.</summary>
        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Workbook
            If HasQuit Then Throw New COMException("The object invoked has disconnected from its clients.", &H80010108)
            Dim book As IWorkbook
            Using s As New FileStream(Filename.Replace("\"c, Path.DirectorySeparatorChar), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                book = WorkbookFactory.Create(s)
            End Using
            Dim w As New Workbook(book)
            _books.Add(w)
            Return w
        End Function

        ''' <summary>Closes every open workbook.</summary>
        Public Sub Close()
            For Each b As Workbook In _books
                b.Book.Close()
            Next
            _books.Clear()
        End Sub
    End Class

    Public Class Workbook
        Friend ReadOnly Book As IWorkbook
        Private ReadOnly _sheets As Sheets

        Friend Sub New(ByVal book As IWorkbook)
            Me.Book = book
            _sheets = New Sheets(Me)
        End Sub

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return _sheets
            End Get
        End Property
    End Class

    Public Class Sheets
        Private ReadOnly _list As New List(Of Worksheet)

        Friend Sub New(ByVal owner As Workbook)
            For i As Integer = 0 To owner.Book.NumberOfSheets - 1
                _list.Add(New Worksheet(owner, owner.Book.GetSheetAt(i)))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        ''' <summary>Index from 1.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                Return _list(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class Worksheet
        Friend ReadOnly Parent As Workbook
        Friend ReadOnly Sheet As ISheet

        Friend Sub New(ByVal owner As Workbook, ByVal sheet As ISheet)
            Parent = owner
            Me.Sheet = sheet
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Sheet.SheetName
            End Get
        End Property

        ''' <summary>Every cell of the sheet.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns)
            End Get
        End Property

        ''' <summary>"A:A" (columns), "5:5" (rows), "$B$3" or "$B$2:$D$3".</summary>
        Public Function Range(ByVal Cell1 As String) As Range
            Dim ends As String() = Cell1.Replace("$", "").Split(":"c)
            Dim r1, c1, r2, c2 As Integer
            ParseCell(ends(0), r1, c1)
            ParseCell(ends(ends.Length - 1), r2, c2)
            If r1 = 0 Then r1 = 1 : r2 = MaxRows
            If c1 = 0 Then c1 = 1 : c2 = MaxColumns
            Return New Range(Me, r1, c1, r2, c2)
        End Function

        Private Shared Sub ParseCell(ByVal text As String, ByRef row As Integer, ByRef col As Integer)
            row = 0 : col = 0
            For Each ch As Char In text.ToUpperInvariant()
                If Char.IsLetter(ch) Then col = col * 26 + AscW(ch) - 64 Else row = row * 10 + AscW(ch) - 48
            Next
        End Sub

        Friend ReadOnly Property MaxRows As Integer
            Get
                Return Parent.Book.SpreadsheetVersion.MaxRows
            End Get
        End Property

        Friend ReadOnly Property MaxColumns As Integer
            Get
                Return Parent.Book.SpreadsheetVersion.MaxColumns
            End Get
        End Property

        ''' <summary>The width of column C (from 0) in points.</summary>
        Friend Function ColumnPoints(ByVal c As Integer) As Double
            If Sheet.IsColumnHidden(c) Then Return 0
            Return Sheet.GetColumnWidthInPixels(c) * 0.75
        End Function

        ''' <summary>The height of row R (from 0) in points.</summary>
        Friend Function RowPoints(ByVal r As Integer) As Double
            Dim row As IRow = Sheet.GetRow(r)
            If row Is Nothing Then Return Sheet.DefaultRowHeightInPoints
            If row.ZeroHeight Then Return 0
            Return row.HeightInPoints
        End Function

        ''' <summary>The left edge of column C (from 0), in points from the sheet's corner.</summary>
        Friend Function ColumnLeft(ByVal c As Integer) As Double
            Return Enumerable.Range(0, c).Sum(Function(i) ColumnPoints(i))
        End Function

        ''' <summary>The top edge of row R (from 0), in points from the sheet's corner.</summary>
        Friend Function RowTop(ByVal r As Integer) As Double
            Return Enumerable.Range(0, r).Sum(Function(i) RowPoints(i))
        End Function

        Private _shapes As Shapes

        ''' <summary>The drawing objects of the sheet, read once.</summary>
        Public ReadOnly Property Shapes As Shapes
            Get
                If _shapes Is Nothing Then _shapes = New Shapes(Me)
                Return _shapes
            End Get
        End Property

        ''' <summary>Makes this the active sheet of its workbook.</summary>
        Public Sub [Select]()
            Parent.Book.SetActiveSheet(Parent.Book.GetSheetIndex(Sheet))
        End Sub
    End Class

End Namespace
