Imports System.Reflection

''' <summary>Drives the program's own window as a user does: folder, file, sheets, buttons, answers.</summary>
Module Harness
    ''' <summary>
    ''' Holds the box texts seen since the last AnswerMessages, in the order they appeared.
    ''' </summary>
    Public Messages As New List(Of String)
    Private _answers As New Queue(Of DialogResult)
    ''' <summary>
    ''' WithEvents lets Tick keep handling the timer each time AnswerMessages replaces it.
    ''' </summary>
    Private WithEvents _timer As Timer
    Private _folders As New List(Of String)

    Sub Check(ByVal condition As Boolean, ByVal what As String)
        If Not condition Then Throw New Exception(what)
    End Sub

    Function NewFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "cymeza-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(d)
        _folders.Add(d)
        Return d
    End Function

    ''' <summary>Deletes the folders that NewFolder made.</summary>
    Sub DeleteFolders()
        For Each d As String In _folders
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
        _folders.Clear()
    End Sub

    ''' <summary>The program's main window, its default instance as the program starts it.</summary>
    Function StartForm() As CYMEZA.TextLayoutForm
        ' Uses the My.Forms default instance rather than a new form, so this is the window the
        ' program itself starts. CloseForm clears it so the next test gets a fresh one.
        Dim f As CYMEZA.TextLayoutForm = CYMEZA.My.MyProject.Forms.TextLayoutForm
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Sub CloseForm()
        ' Walks a copy of OpenForms, since closing a form removes it from that collection.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            f.Close()
            f.Dispose()
        Next
        CYMEZA.My.MyProject.Forms.TextLayoutForm = Nothing
    End Sub

    ''' <summary>Opens FOLDER in Dir1 and clicks FILE in File1.</summary>
    Sub OpenBook(ByVal f As CYMEZA.TextLayoutForm, ByVal folder As String, ByVal file As String)
        f.Dir1.Path = folder
        Dim i As Integer = f.File1.Items.IndexOf(file)
        Check(i >= 0, file & " is not listed in File1")
        f.File1.SelectedIndex = i
        Application.DoEvents()
    End Sub

    ''' <summary>Selects the sheets and clicks Command1; the message boxes get ANSWERS in turn.</summary>
    Sub Convert(ByVal f As CYMEZA.TextLayoutForm, ByVal answers As DialogResult(), ByVal ParamArray sheets As String())
        f.List1.ClearSelected()
        For Each s As String In sheets
            ' A sheet name that is not in List1 gives index -1, which SetSelected rejects with an
            ' exception.
            f.List1.SetSelected(f.List1.Items.IndexOf(s), True)
        Next
        ' The timer starts before the click because PerformClick does not return while a message
        ' box is modal. The modal box's message loop still runs the timer's ticks.
        AnswerMessages(answers)
        f.Command1.PerformClick()
        _timer.Stop()
    End Sub

    Sub AnswerMessages(ByVal answers As DialogResult())
        Messages.Clear()
        _answers = New Queue(Of DialogResult)(answers)
        _timer = New Timer With {.Interval = 20}
        _timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
            ' A box whose DialogResult is already set is closing. Skipping it keeps one box from
            ' being recorded and answered twice.
            If box.GetType().Name <> "MessageBoxForm" OrElse box.DialogResult <> DialogResult.None Then Continue For
            Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
            ' Setting DialogResult closes the modal box. There must be an answer for every box, or
            ' Dequeue throws on the empty queue.
            box.DialogResult = _answers.Dequeue()
        Next
    End Sub
End Module
