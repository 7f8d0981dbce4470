Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Friend Class TextLayoutForm
	Inherits System.Windows.Forms.Form
	Private Shadows Scale As Single
	'
	'
	'  ***　本体　***
	'
	Private Sub ExportWorksheetToSxf(ByRef WORKPAGE As Short, ByRef GBLINCANCELFLAG As Boolean) 'WORKPAGE=シートNO
		'
		'初期化
		'
		LayerCount = 0
		SxfRecordId = 0
		CELLNURIN = 0
		FontCount = 0
		INGI = 0 'index
		'
		Acad2000Handle = 0
		FigureFlag = 0
		FREEA = 0
		FREEC = 0
		' The usage table is rebuilt empty for every sheet exported.
		ReDim ComponentUsage(3, 18)
		YTEIGICOLN = 16
		ReferenceSwitch = 1
		'
		Me.Enabled = False '本体処理中
		' The flag is cleared so that a cancel from an earlier run does not stop this one.
		GBLINCANCELFLAG = False
		Form1.Show() 'キャプション
		'
		'セット
		'
		GOSUBSETTEI()
		'シートセット
		xlSheet = xlBook.Worksheets(WORKPAGE)
		'アクティブシート切替(処理するシート操作はこのコードでアクティブにする)
		xlApp.Sheets(WORKPAGE).Select()
		STANFONT = CStr(xlApp.StandardFont)
		STANFONTSIZE = CSng(xlApp.StandardFontSize)
		' File numbers 2 and 3 are fixed, and the output steps below write to these numbers.
		If DxfOutputEnabled = 1 Then Call FileOpen(2, RDIR & DxfTempPath, OpenMode.Output) 'データの読み込み
		If SxfOutputEnabled = 1 Then Call FileOpen(3, RDIR & SxfTempPath, OpenMode.Output)
		'
		'幅　SXF設定
		'
		GOSUBWIDE()
		'
		'納りのアウトプット　save.SEIDO
		'
		GOSUBNURIOUT()
		'
		'罫線のアウトプット
		'
		GOSUBKEISENOUT()
		'
		'図形のアウトプット DxfLineNamesの設定
		'
		GOSUBZUKEI()
		'
		'閉じる
		'
		FileClose() '全て閉じる
		' FileClose with no argument closes every open file number, so files 2 and 3 are finished
		' before the feature list and the header are written.
		If SxfOutputEnabled = 1 Then WriteFeatureList()
		If DxfOutputEnabled = 1 Then WriteDxfHeader()
		FileClose() '全て閉じる
		' The cancel state is saved before Form1 closes and put back afterwards, so closing the
		' progress form cannot change what the caller receives.
		Dim Z As Boolean
		Z = GBLINCANCELFLAG
		Form1.Close() 'キャプション
		GBLINCANCELFLAG = Z
		' Dropping the default instance means the next run shows a new progress form.
		Form1 = Nothing
		Me.Enabled = True
		Me.Activate()
		FileClose() '全て閉じる
	End Sub
	'
	'  ***　タイマー処理
	'
	Private Sub GOSUBPIC()
		' DoEvents lets the cancel button and the progress text be handled while the export loops
		' run.
		System.Windows.Forms.Application.DoEvents()
		If GBLINCANCELFLAG = True Then
			' Alerts are turned off so Excel quits without asking to save, and CANCELMEMO records
			' that the cancel happened.
			xlApp.DisplayAlerts = False
			xlApp.Quit()
			CANCELMEMO = 1
		ElseIf JobCount > JOBG Then
			ProgressMarks = New String("I"c, JobCount)
			Text4.Text = ProgressMarks
			JOBG = JobCount
		End If
	End Sub
	'
	'  ***　セット　***
	'
	Private Sub GOSUBSETTEI()
		'
		'制御変数
		'
		If PCUT <> 1 Then PCUT = 0 'sdcadmi
		DxfOutputEnabled = 1
		SxfOutputEnabled = 1
		BlackWhiteMode = 2 '初期なのでカラー
		Scale = 1 '初期設定で要素出力
		YOUSHI = 3 ' v3(4 ' v1(A4
		XWIDE = 420
		YWIDE = 297
		' When RENKA is 1, the paper grows from 420 x 297 to 841 x 594.
		If RENKA = 1 Then
			YOUSHI = 1 ' v3(4 ' v1(A4
			XWIDE = 841
			YWIDE = 594
		End If
		CircleRatio = 0.99 '円の変化点
		SEIDOK = 0.1 'XL納り誤差
		SEIDOM = 0.1 '罫線誤差1.4142
		KETUSET = 0
		'キャプションセット
		TextWidth2 = 1
		HorizontalRatio1 = 1
		HorizontalRatio2 = 1
		VerticalRatio1 = 1
		VerticalRatio2 = 1
		' When the box is checked, the horizontal ratio becomes 0.78 and both vertical ratios
		' become 0.9. Otherwise all four ratios stay at 1.
		If CheckBox1.CheckState = CheckState.Checked Then '細尺採用
			HorizontalRatio1 = 1
			HorizontalRatio2 = 0.78
			VerticalRatio1 = 0.9
			VerticalRatio2 = 0.9
		End If
		YOKOPICH = 1
		TATEPICH = 1.2
		YOffset = 0.5
		XOffset = 1
		'システム域レイヤ設定（TYPE 9）固定要素、計算してとる
		'RECTANG は位置なし間隔なしで座標をとる。面積の概念　例Rectangle A,0,0,420,594
		'固定要素
		'LineWeightCodes
		'   White=7     Yellow=2    Magenta=6
		'   Red=1       Cyan=4	    Black=0
		'   Green=3     Blue=5      Grey=8
		LineWeightCodes(1) = 1
		LineWeightCodes(2) = 2
		LineWeightCodes(3) = 4
		LineWeightCodes(4) = 5
		LineWeightCodes(5) = 6
		'       実線      点線        一点鎖線      二点鎖線
		'   太4		4   齣    太4   齣長2	  太4    齣長2 齣短1  太4    齣長2 齣短1 齣短1
		'   中2		2   齣l	  中2	齣短2	中2     齣短2 齣短0.5中2	齣短2 齣短0.5齣短0.5
		'   細1		1   齣·	  細1	齣短1	細1	    齣短1 齣短0.25細1	齣短1 齣短0.25齣短0.25
		'(1-3)SXF 段組と枠線
		'(4-8)五線譜
		CurrentIndex = 1     ' ONSET 1045,20
		' Blank layer names become LAYER1 to LAYER18 before duplicates are matched, so blank
		' entries are not merged into one layer.
		Do Until CurrentIndex > 18 '012A. ONSTRAT' ONLAY1044,105
			If LayerNames(CurrentIndex) = "" Then LayerNames(CurrentIndex) = "LAYER" & Format(CurrentIndex, "#")
			CurrentIndex = CurrentIndex + 1
		Loop
		'DXF
		DxfLineNames(1) = "実線"    '　連続(CONTINUOUS)
		' Style 1 is always CONTINUOUS. The other styles are only filled in when empty, so values
		' set earlier are kept.
		DxfLineStyles(1) = "CONTINUOUS"    '要素がなければの設定
		DxfLineNames(2) = "破線"    '　点線(DOT)
		If DxfLineStyles(2) = "" Then DxfLineStyles(2) = "HIDDEN"
		DxfLineNames(3) = "一点短鎖線"    '　一点短鎖線(DASHDOT)
		If DxfLineStyles(3) = "" Then DxfLineStyles(3) = "DASHDOT"
		DxfLineNames(4) = "二点短鎖線"    '　二点短鎖線(DIVIDE)
		If DxfLineStyles(4) = "" Then DxfLineStyles(4) = "DIVIDE"
		DxfLineNames(5) = "点線"   '　破線(HIDDEN)
		If DxfLineStyles(5) = "" Then DxfLineStyles(5) = "DOT"
		DxfLineNames(6) = "長破線"    '　破線(HIDDEN2)
		If DxfLineStyles(6) = "" Then DxfLineStyles(6) = "HIDDEN2"
		DxfLineNames(7) = "一点長鎖線"    '　一点短鎖線(DASHDOT2)
		If DxfLineStyles(7) = "" Then DxfLineStyles(7) = "DASHDOT2"
		DxfLineNames(8) = "二点長鎖線"    '　二点短鎖線(DIVIDE2)
		If DxfLineStyles(8) = "" Then DxfLineStyles(8) = "DIVIDE2"
		If TEXTSTY = "" Then TEXTSTY = "TEXTSTYLE"
		If DxfLineStyles(2) = "" Then DxfLineStyles(2) = "HIDDEN"
		If DxfLineStyles(3) = "" Then DxfLineStyles(3) = "DASHDOT"
		If DxfLineStyles(4) = "" Then DxfLineStyles(4) = "DIVIDE"
		If DxfLineStyles(5) = "" Then DxfLineStyles(5) = "DOT"
		'LayerNamesセット
		'LAYX 戻り値レイヤ番号（LY)
		CurrentIndex = 1 ' ONSTRAT' ONLAY1044,105
		' Each of the 18 entries gets a layer number, and an entry whose name repeats an earlier
		' one reuses that earlier number. For example, names A, B, A give LAYX 1, 2, 1 and
		' LayerCount 2.
		Do Until CurrentIndex > 18 '012A. ONSTRAT' ONLAY1044,105
			For InnerIndex = 1 To CurrentIndex - 1
				If LayerNames(CurrentIndex) = LayerNames(InnerIndex) Then
					LAYX(CurrentIndex) = InnerIndex
					GoTo 1232000 'ノーセット
				End If
			Next InnerIndex
			' LayerCount must be zero before this loop, which the export routine sets at its
			' start; otherwise the layer numbers keep rising across runs.
			LayerCount = LayerCount + 1
			LAYX(CurrentIndex) = LayerCount
1232000:
			CurrentIndex = CurrentIndex + 1
		Loop
		'SXFでOUTして戻ったときセットする
		ColourNames(1) = "black"
		ColourNames(2) = "red"
		ColourNames(3) = "green"
		ColourNames(4) = "blue"
		ColourNames(5) = "yellow"
		ColourNames(6) = "magenta"
		ColourNames(7) = "cyan"
		ColourNames(8) = "white"
		ColourNames(9) = "deeppink"
		ColourNames(10) = "brown"
		ColourNames(11) = "orange"
		ColourNames(12) = "lightgreen"
		ColourNames(13) = "lightblue"
		ColourNames(14) = "lavender"
		ColourNames(15) = "lightgray"
		ColourNames(16) = "darkgray" 'トレースフレーム
		StyleNames(1) = "continuous"      'SXFでOUTして戻ったときセットする
		StyleNames(2) = "dashed"
		StyleNames(3) = "dashed spaced"
		StyleNames(4) = "long dashed dotted"
		StyleNames(5) = "long dashed double-dotted"
		StyleNames(6) = "long dashed triplicate-dotted"
		StyleNames(7) = "dotted"
		StyleNames(8) = "chain"
		StyleNames(9) = "chain double dash"
		StyleNames(10) = "dashed dotted"  '60   dash dot長
		StyleNames(12) = "dashed double-dotted"    '70   dash space長２倍
		'SXFではDXL色とSX色はマッチングできない
		SxfLineStyleCodes(1) = 1
		SxfLineStyleCodes(2) = 7
		SxfLineStyleCodes(3) = 2
		SxfLineStyleCodes(4) = 10
		SxfLineStyleCodes(5) = 12
		SxfLineStyleCodes(6) = 3
		SxfLineStyleCodes(7) = 4
		SxfLineStyleCodes(8) = 5
		LineWeightStrings(1) = "0.130000"
		LineWeightStrings(2) = "0.180000"
		LineWeightStrings(3) = "0.250000"
		LineWeightStrings(4) = "0.350000"
		LineWeightStrings(5) = "0.500000"
		LineWeightStrings(6) = "0.700000"
		LineWeightStrings(7) = "1.000000"
		LineWeightStrings(8) = "1.400000"
		LineWeightStrings(9) = "2.000000"
		'
		'タンデムカットソフトのDXF／SXFに対応するする
		'
		'
		'AutoCAD対応のDXF
		'    色ナンバー　０は作業レイヤー　１から
		'       黒　白　赤　黄　緑　青　マゼンダ　シアン
		'       7.1 1.2 3.3 4.4 5.5 2.6 6.7 4.1
		'       7.1 1.2 1.3 2.3 2.4 3.4 3.5 4.5　かくれ色
		DxfColorCodes(1) = 7
		DxfColorCodes(2) = 1
		DxfColorCodes(3) = 3
		DxfColorCodes(4) = 5
		DxfColorCodes(5) = 2
		DxfColorCodes(6) = 6
		DxfColorCodes(7) = 4
		DxfColorCodes(8) = 7
		DxfColorCodes(9) = 1
		DxfColorCodes(10) = 2
		DxfColorCodes(11) = 6
		DxfColorCodes(12) = 3
		DxfColorCodes(13) = 4
		DxfColorCodes(14) = 5
		DxfColorCodes(15) = 8
		DxfColorCodes(16) = 9
		DxfLineStyleCodes(1) = 1 'continuous      'SXFでOUTして戻ったときセットする
		DxfLineStyleCodes(2) = 2 'dashed'
		DxfLineStyleCodes(3) = 6 'long dashed dotted'
		DxfLineStyleCodes(4) = 7 'long dashed double-dotted'
		DxfLineStyleCodes(5) = 8 'long dashed triplicate-dotted'
		DxfLineStyleCodes(6) = 6 'dotted'
		DxfLineStyleCodes(7) = 5 'chain'
		DxfLineStyleCodes(8) = 3 'chain double dash'
		'
		'CAM対応DXF
		'
		YTEIG3(0, 1) = 0
		YTEIG3(1, 1) = 0
		YTEIG3(2, 1) = 0
		DXFON(1) = "ＭＳ ゴシック"
		DXFON(2) = "ＭＳ 明朝"
		DXFONN = 2
	End Sub
End Class
