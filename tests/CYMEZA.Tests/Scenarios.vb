Imports NPOI.SS.UserModel

''' <summary>Jobs that end the program run in a child process ("--child NAME DIR"); FlowTests
''' starts it and looks at what it left.</summary>
Module Scenarios
    Private WithEvents _cancel As Timer

    Function RunChild(ByVal name As String, ByVal dir As String) As Integer
        Dim exe As String = Reflection.Assembly.GetExecutingAssembly().Location
        Using p As Process = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" --child {name} ""{dir}""") With {.UseShellExecute = False})
            Check(p.WaitForExit(60000), name & " did not end")
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>Two sheets with a bordered, written cell each.</summary>
    Sub TwoSheets(ByVal dir As String, Optional ByVal book As String = "本.xlsx")
        Books.Save(dir, book, Sub(wb)
                                      For Each name As String In {"一", "二"}
                                          Dim sh As ISheet = Grid(wb, name, 3, 3)
                                          CellRuleTests.Box(sh, 1, 1)
                                          sh.GetRow(1).GetCell(1).SetCellValue(name)
                                      Next
                                  End Sub)
    End Sub

    ''' <summary>Converts both sheets and answers Yes to "終了しますか？".</summary>
    Public Sub ConvertAndEnd(ByVal dir As String)
        Dim f As CYMEZA.TextLayoutForm = StartForm()
        OpenBook(f, dir, "本.xlsx")
        Convert(f, {DialogResult.Yes}, "一", "二")
        Console.WriteLine("still running")
    End Sub

    ''' <summary>Clicks Command1 with no sheet chosen.</summary>
    Public Sub ConvertNothing(ByVal dir As String)
        Dim f As CYMEZA.TextLayoutForm = StartForm()
        OpenBook(f, dir, "本.xlsx")
        Convert(f, {})
        Console.WriteLine("still running")
    End Sub

    ''' <summary>Clicks キャンセル on the progress window as soon as it shows during the first sheet.</summary>
    Public Sub CancelConversion(ByVal dir As String)
        Dim f As CYMEZA.TextLayoutForm = StartForm()
        OpenBook(f, dir, "本.xlsx")
        _cancel = New Timer With {.Interval = 1}
        _cancel.Start()
        Convert(f, {}, "一", "二")
        Console.WriteLine("still running")
    End Sub

    Private Sub ClickCancel(ByVal sender As Object, ByVal e As EventArgs) Handles _cancel.Tick
        For Each progress As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf progress Is CYMEZA.Form1 Then _cancel.Stop() : CType(progress, CYMEZA.Form1).Command1.PerformClick()
        Next
    End Sub
End Module
