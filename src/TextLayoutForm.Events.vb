' Lists the worksheets of an Excel workbook and passes the selected ones to ExportWorksheetToSxf,
' which writes .dxf and .sfc files next to the workbook. The load handler sets the free-use limits
' from RENKA and starts one late-bound Excel instance, xlApp, which every other handler shares.
' The Drive1, Dir1 and File1 handlers keep RDIR as the chosen folder with a trailing separator.
' Picking a file opens it read-only and fills List1 together with _sheetIndices. Command1 relies
' on WORKFILE and _sheetIndices from that step, warns about files it would overwrite, and ends by
' quitting Excel or by leaving the form open.
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Friend Class TextLayoutForm
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Runs before the form is shown, so xlApp, RDIR and the output switches exist before any file
    ''' is picked or Command1 is pressed.
    ''' </summary>
    Private Sub TextLayoutForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ZUTEXTSW = 1

        _versionTag = "Ver4.3"

        SHOUMINEN = 14 '使用期限（西暦）
        SHOUMITUKI = 7  '使用期限（月）
        '試用開始ですので 賞味期限切れとは 使用期限内に購入しない事です。

        Dim T_Flag As Boolean = 0
        If T_Flag = True Then
            RENKA = 1 '1:完全版、2 体験版、0 フリー版
        End If


        If T_Flag = True Then
            If ((24000 + SHOUMINEN * 12 + SHOUMITUKI) = (SEIREKI * 12 + KONGETU)) = False Then '20xx年xx月
                RENKA = 0
            End If
        End If

        ' A RENKA other than 1 or 0 leaves FREEX, FREEY, FREEN and the form size as they were
        ' before Load.
        Select Case RENKA

            Case 1

                If T_Flag = True Then
                    Me.Text = "エクセル to SXF VB2010 シンプル版 " & _versionTag
                    SHOUMINEN = 100  '使用期限 20xx年
                    SHOUMITUKI = 12  '使用期限 １２月
                Else
                    Me.Text = "エクセル to SXF VB2010 シンプル版（試用版）" & _versionTag
                End If


                FREEX = 676
                FREEY = 9999
                FREEN = 9999
                Me.Height = 462 '366:768設定
                Me.Width = 568 '748：768設定

            Case 0
                Me.Text = "エクセル to SXF VB2010 フリー版" & _versionTag

                SHOUMINEN = 14 '使用期限（西暦）
                SHOUMITUKI = 7  '使用期限（月）

                FREEX = 20 '無料で使える表の丸を囲むセルの大きさ（横）
                FREEY = 20 '無料で使える表の丸を囲むセルの大きさ（縦）
                FREEN = 20 '無料で使える文字数

                ' With SHOUMINEN 14 and SHOUMITUKI 7 the left side is 24000 + 168 + 7 = 24175;
                ' once SEIREKI * 12 + KONGETU exceeds it, each limit drops from 20 to 10 and
                ' Label9 turns red.
                If ((24000 + SHOUMINEN * 12 + SHOUMITUKI) < (SEIREKI * 12 + KONGETU)) Then '20xx年xx月
                    FREEX = FREEX / 2 '無料で使える表の丸を囲むセルの大きさ（横）／２
                    FREEY = FREEY / 2 '無料で使える表の丸を囲むセルの大きさ（縦）／２
                    FREEN = FREEN / 2 '無料で使える文字数

                    Label9.ForeColor = System.Drawing.Color.Red

                End If

                Me.Height = 356 '366:768設定
                Me.Width = 568 '748：768設定
        End Select

        HOUZIN = 1 '1:第3面Book.xlsxも OK

        xlApp = VB.CreateObject("Excel.Application")
        _excelVersion = xlApp.Version.ToString

        DrivePath = CurDir() & "\"  '1DRIVE

        ' INTAPURITA = 1 makes FormClosing and the cancel path at LABEL017 keep the temporary
        ' files.
        If InStr(DrivePath, "VBNET") > 0 Then   '1Drive
            DrivePath = "C:\VBNET\CYMEZA\"
            INTAPURITA = 1
        End If
        ' Only the drive letter is kept, so RDIR starts as "C:" with no folder; Dir1_Change1
        ' rebuilds it from the directory list once the path changes.
        _driveLetter = VB.Left(DrivePath, 1)
        RDIR = _driveLetter & ":"
        Drive1.Drive = _driveLetter & ":" '1DRIVE
        Dir1.Path = "\"

        File1.Pattern = "*.xls"

        If _excelVersion >= 12 Then   '2007.2010の時
            File1.Pattern = "*.xls; *.xlsx"
        Else
            File1.Pattern = "*.xls"
        End If

        If True Then
        Else
            For _listIndex = -1 To 9 '取決.csv　取決０.csv  取決１.csv　取決2.csv　・・・・
                RESFILE = "取決.csv"
                If _listIndex > -1 Then
                    RESFILE = "取決" & Chr(_listIndex + Asc("0")) & ".csv"
                End If
                Try
                    FileOpen(1, DrivePath & RESFILE, OpenMode.Input)
                    FileClose()
                    GoTo LABEL020
                Catch ex As Exception
                Finally

                End Try
                RESFILE = ""
                YOUSHI = 1
                Scale = 1
            Next

            DxfOutputEnabled = 1
            SxfOutputEnabled = 1

            _displayText = "ありません"
            MsgBox("設定ファイルがないので" & Chr(13) & "プログラム内蔵の設定で変換します!!", MsgBoxStyle.Exclamation)

            RESFILE = ""

            GoTo LABEL021 '20111206

LABEL020:
            RESFILE = DrivePath & RESFILE

        End If
LABEL021:
        ' The defaults below only fill values that are still empty or zero after this call, and
        ' they clamp SEIDOK and SEIDOM into 0..1.
        Call GOSUBOF1S() '20111206

        ' Str puts a leading space before a positive number, so YOUSHI 3 shows "3" and YOUSHI 12
        ' shows only "2".
        Text1.Text = VB.Right(Str(YOUSHI), 1)
        Text2.Text = VB.Format(Scale, "###")
        If SxfTempPath = "" Then
            SxfTempPath = "SXFTMP.tmp"
        End If
        If DxfTempPath = "" Then
            DxfTempPath = "DXFTMP.tmp"
        End If

        ' From here on both outputs are on, so Command1 puts .dxf in slot 1 and .sfc in slot 2 of
        ' _extensions.
        DxfOutputEnabled = 1
        SxfOutputEnabled = 1

        If SEIDOK < 0 Then
            SEIDOK = 0
        ElseIf SEIDOK > 1 Then
            SEIDOK = 1
        End If

        If SEIDOM < 0 Then
            SEIDOM = 0
        ElseIf SEIDOM > 1 Then
            SEIDOM = 1
        End If

        ' A zero pitch is shown in Label9 as 100% across and 120% down.
        If YOKOPICH = 0 Then
            YOKOPICH = 1
        End If
        If TATEPICH = 0 Then
            TATEPICH = 1.2
        End If


        CurrentLine = _displayText & Chr(13) & Chr(10) & "　"

        CurrentLine = "SXF( sfc) と DXF"
        If Acad2000Flag = 1 Then
            CurrentLine = CurrentLine & "(2000)"
        End If
        CurrentLine = CurrentLine & " の 両方を出力" & Chr(13) & Chr(10)

        CurrentLine = CurrentLine & "文字ピッチは横" & Str(YOKOPICH * 100) & "％、縦" & Str(TATEPICH * 100) & "％" & Chr(13) & Chr(10)

        If RENKA = 0 Then '20110329

            If FREEX < 20 Then '無料で使用できる表の大きさ
                CurrentLine = CurrentLine & "賞味期限切に付 " & FREEX & "列ｘ" & FREEY & "行ｘ" & FREEN & "文字に制限されました"
                CurrentLine = CurrentLine & "新版を入手して下さい"
            Else
                CurrentLine = CurrentLine & Chr(13) & Chr(10) & "機能制限 " & Chr(13) & Chr(10) & "表形式：" & FREEX & "列 ｘ " & FREEY & "行 ｘ " & FREEN & "文字　　図形数：" & FREEY

            End If

        End If

        Label9.Text = CurrentLine
        CurrentLine = ""

        If RENKA = 0 Then
            ' Str keeps its leading space, so SHOUMINEN 14 and SHOUMITUKI 7 give "賞味期限：20 14年
            ' 7月末日".
            CurrentLine = "賞味期限：20" & Str(SHOUMINEN) & "年" & Str(SHOUMITUKI) & "月末日" & Chr(13) & Chr(10) & "それ以降は制限値が半減します"

        Else

            If T_Flag = True Then
                CurrentLine = "試用期間：20" & Str(SHOUMINEN) & "年" & Str(SHOUMITUKI) & "月末日" & Chr(13) & Chr(10) & "それ以降もフリー版として使えます"
            End If
        End If

        Label6.Text = CurrentLine

    End Sub


    Private Sub Drive1_SelectedIndexChanged1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Drive1.SelectedIndexChanged
        ' If the drive is not ready, the failed assignment is skipped and Dir1 keeps its earlier
        ' path.
        On Error Resume Next
        Dir1.Path = Drive1.Drive
        On Error GoTo 0
    End Sub


    Private Sub Dir1_Change1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Dir1.Change
        File1.Path = Dir1.Path
        RDIR = File1.Path
        ' InStr is nonzero when the path already ends in ":" or "\", so "C:\" is left alone and
        ' "C:\Data" becomes "C:\Data\". Every later RDIR & filename depends on this separator.
        If InStr(":\", VB.Right(RDIR, 1)) = 0 Then
            RDIR = RDIR & "\"
        End If
    End Sub


    Private Sub file1_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles File1.SelectedIndexChanged
        WORKFILE = File1.FileName
        ' Counts the characters after the last dot: "book.xlsx" gives 9 - 5 = 4, a format older
        ' Excel cannot open, and "a.b.xls" gives 3.
        CurrentIndex = Len(WORKFILE) - InStrRev(WORKFILE, ".")
        If CurrentIndex > 3 And _excelVersion < 12 Then '2007 trial
            List1.Items.Clear()
            List1.Items.Add("")
            List1.Items.Add("お使いのエクセルに")
            List1.Items.Add("未対応のファイル形式です")
            List1.Items.Add("処理できません")
            List1.SelectionMode = Windows.Forms.SelectionMode.None
            Exit Sub
        Else
            List1.SelectionMode = Windows.Forms.SelectionMode.MultiExtended
        End If

        ' Closes the workbook from the previous pick, so only one workbook is open in the shared
        ' instance at a time.
        xlApp.Workbooks.Close()
        xlBook = xlApp.Workbooks.Open(RDIR & WORKFILE, ReadOnly:=True)

        GOKAN = Len(WORKFILE)
        WORKFILE = VB.Left(WORKFILE, InStrRev(WORKFILE, ".") - 1)
        ' WORKFILE now ends before the last dot, so this difference is the extension length with
        ' its dot: 4 for ".xls".
        If GOKAN - Len(WORKFILE) = 4 Then
            ' An .xls file gives GOKAN 0 and INDPOINT 20; any other extension, such as .xlsx,
            ' gives 1 and 14.
            GOKAN = 0
            INDPOINT = 20
        Else
            GOKAN = 1
            INDPOINT = 14

        End If


        List1.Items.Clear()

        _listIndex = xlBook.Worksheets.Count
        ' Starts at -1 so that the first sheet listed lands in _sheetIndices(0), matching List1
        ' row 0.
        _selectedSheetCount = -1


        For CurrentIndex = 1 To _listIndex
            ' A sheet whose Select raises an error is left out, so List1 row k maps to workbook
            ' sheet _sheetIndices(k), which can differ from k + 1.
            On Error GoTo LABEL010
            xlSheet = xlBook.Worksheets(CurrentIndex)
            xlApp.Sheets(CurrentIndex).Select()

            _selectedSheetCount = _selectedSheetCount + 1
            _sheetIndices(_selectedSheetCount) = CurrentIndex
            List1.Items.Add(xlBook.Worksheets(CurrentIndex).Name)
            GoTo LABEL011
LABEL010:
            ' Resume clears the trapped error so that On Error GoTo LABEL010 can trap again on the
            ' next sheet.
            Resume LABEL011
LABEL011:
            On Error GoTo 0
        Next

    End Sub


    Private Sub TextLayoutForm_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' The cleanup goes on even when a temporary file does not exist.
        On Error Resume Next

        If INTAPURITA = 0 Then

            If DxfOutputEnabled = 1 Then
                CreateObject("scripting.filesystemObject").deletefile(RDIR & DxfTempPath)
            End If

            If SxfOutputEnabled = 1 Then
                CreateObject("scripting.filesystemObject").deletefile(RDIR & SxfTempPath)
            End If

        End If

        xlApp.DisplayAlerts = False 'メッセージ表示を無効 20110329

        xlApp.Quit()

        xlSheet = Nothing 'シート
        xlBook = Nothing 'ブック
        xlApp = Nothing 'エクセル

        On Error GoTo 0

    End Sub
    Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click

        If DxfOutputEnabled = 1 Then '1=OK 0=NO

            ' _extensions is filled from index 1, so with only SXF enabled, .sfc sits at index 1.
            _outputTypeCount = 1
            _extensions(1) = ".dxf"
        Else
            _outputTypeCount = 0
        End If

        If SxfOutputEnabled = 1 Then '1=OK 0=NO

            _outputTypeCount = _outputTypeCount + 1
            _extensions(_outputTypeCount) = ".sfc"

        End If

        ' StrConv with vbNarrow turns full-width digits into half-width, such as "３" into "3", so
        ' that Val can read them; text that is not a number gives 0.
        YOUSHI = Val(StrConv(Text1.Text, vbNarrow))

        Scale = Val(StrConv(Text2.Text, vbNarrow))

        _warningText = ""

        ' Dir returns the name only when the file exists, so each existing temporary file is added
        ' to the overwrite warning.
        ProgressMarks = Dir(RDIR & SxfTempPath)

        If ProgressMarks > "" Then
            _warningText = _warningText & ProgressMarks & Chr(13) & Chr(10)
        End If

        ProgressMarks = Dir(RDIR & DxfTempPath)

        If ProgressMarks > "" Then
            _warningText = _warningText & ProgressMarks & Chr(13) & Chr(10)
        End If

        For _listIndex = 0 To List1.Items.Count - 1

            ' An empty first row is what the unsupported-format branch leaves behind, so the
            ' button then does nothing.
            If List1.Items(0) = "" Then

                Exit Sub

            End If

            For CurrentIndex = 1 To _outputTypeCount

                If List1.GetSelected(_listIndex) Then

                    ' An output name is WORKFILE without its extension, then the sheet name, then
                    ' the extension: book.xlsx with sheet Sheet1 gives bookSheet1.dxf in RDIR.
                    ProgressMarks = Dir(RDIR & WORKFILE & List1.Items(_listIndex).ToString & _extensions(CurrentIndex))

                    If ProgressMarks > "" Then

                        _warningText = _warningText & ProgressMarks & Chr(13) & Chr(10)
                    End If
                End If
            Next
        Next


        If _warningText = "" Then
        Else
            _warningText = _warningText & "が上書きされます!!"
            ' Any answer but OK skips the conversion and ends the program.
            KEISW = MsgBox(_warningText, MsgBoxStyle.Critical + MsgBoxStyle.OkCancel + MsgBoxStyle.Question)
            _warningText = ""

            If KEISW <> vbOK Then

                GoTo LABEL019

            End If
        End If


        _progressCounter = 0
        For _listIndex = 1 To List1.Items.Count

            If List1.GetSelected(_listIndex - 1) Then

                ' The counter runs 1 to 10 and then starts again, so Text3 shows up to ten
                ' squares; it stays 0 only when no sheet is selected.
                _progressCounter = _progressCounter Mod 10 + 1
                Text3.Text = New String("■", _progressCounter)
                Text4.Text = ""
                SHNAME = List1.Items(_listIndex - 1).ToString


                ' The sheet number comes from _sheetIndices because List1 rows can skip sheets. A
                ' True GBLINCANCELFLAG on return jumps to the cancel cleanup, which ends the
                ' program.
                ExportWorksheetToSxf(_sheetIndices(_listIndex - 1), GBLINCANCELFLAG) '1201
                If GBLINCANCELFLAG Then '1201
                    GBLINCANCELFLAG = False '1201
                    CANCELMEMO = 1 '1201
                    GoTo LABEL017 '1201
                End If


            End If
        Next
        GoTo LABEL018

LABEL017:

        On Error Resume Next

        ' Deletes both temporary files whatever the output switches are, but only when INTAPURITA
        ' is 0.
        If INTAPURITA = 0 Then
            CreateObject("scripting.filesystemObject").deletefile(RDIR & DxfTempPath)
            CreateObject("scripting.filesystemObject").deletefile(RDIR & SxfTempPath)
        End If
        xlApp.DisplayAlerts = False 'メッセージ表示を無効 20110329
        xlApp.Quit()

        xlSheet = Nothing 'シート
        xlBook = Nothing 'ブック
        xlApp = Nothing 'エクセル
        On Error GoTo 0

        End

LABEL018:

        Text3.Text = ""
        Text4.Text = ""

        If CANCELMEMO = 1 Then '1201
            Exit Sub '1201
        End If '1201

        ' An empty list means no workbook was loaded, and the program ends here.
        If List1.Items.Count = 0 Then
            End
        End If

        _listIndex = 0
        ' _listIndex is reused to hold the answer, and it stays 0 when nothing was exported.
        If _progressCounter > 0 Then
            _listIndex = MsgBox(_warningText & Chr(13) & Chr(10) & "変換が完了しました" & Chr(13) & Chr(10) & "プログラムを終了しますか？", MsgBoxStyle.Question + MsgBoxStyle.YesNo)
        End If


        ' Yes deletes the temporary files and ends; No keeps the form and Excel open.
        If _progressCounter = 0 Or _listIndex = vbYes Then

            ' As at LABEL017, a temporary file that was never written does not stop the cleanup.
            On Error Resume Next
            If INTAPURITA > -1 Then

                If DxfOutputEnabled = 1 Then

                    CreateObject("scripting.filesystemObject").deletefile(RDIR & DxfTempPath)

                End If

                If SxfOutputEnabled = 1 Then

                    CreateObject("scripting.filesystemObject").deletefile(RDIR & SxfTempPath)

                End If

            End If

        Else
            Exit Sub

        End If

' Reached when the overwrite prompt is refused, when nothing was exported, or after Yes; in each
' case Excel is quit before End.
LABEL019:

        xlApp.DisplayAlerts = False 'メッセージ表示を無効 20110329
        xlApp.Quit()

        xlSheet = Nothing 'シート
        xlBook = Nothing 'ブック
        xlApp = Nothing 'エクセル
        On Error GoTo 0

        End

    End Sub
End Class
