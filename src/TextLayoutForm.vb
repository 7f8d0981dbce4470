<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TextLayoutForm
    Inherits System.Windows.Forms.Form
#Region "Windows フォーム デザイナで生成されたコード "

	''' <summary>
	''' Field initializers, including the Excel creation above, run right after this base call and
	''' before InitializeComponent.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()

		'この呼び出しは、Windows フォーム デザイナで必要です。
		InitializeComponent()
	End Sub
	'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		' Disposing is True only when Dispose is called from code. In that case the managed
		' components are released here. From the finalizer path it is False, and only the base
		' class runs.
		If Disposing Then
			' components is assigned only inside InitializeComponent, so this check covers an
			' instance whose construction stopped before that call.
			If Not components Is Nothing Then
				' Of the objects created in InitializeComponent, only ToolTip1 is handed the
				' components container, so disposing the container is what disposes the tooltip.
				components.Dispose()
			End If
		End If
		' The base call runs whether Disposing is True or False, so the Form still gets to release
		' its own window resources. When Disposing is True, this also releases the child controls
		' added to Controls.
		MyBase.Dispose(Disposing)

	End Sub
	'Windows フォーム デザイナで必要です。
	Private components As System.ComponentModel.IContainer
	''' <summary>
	''' ToolTip1 is built with the components container, which ties its lifetime to the Dispose
	''' override above.
	''' </summary>
	Public ToolTip1 As System.Windows.Forms.ToolTip

    ''' <summary>
    ''' Text4 and Text3 are set ReadOnly with TabStop False, so the user can neither type into them
    ''' nor reach them with the Tab key. They act as display fields next to Command1.
    ''' </summary>
    Public WithEvents Text4 As System.Windows.Forms.TextBox
    Public WithEvents Text3 As System.Windows.Forms.TextBox
    Public WithEvents Command2 As System.Windows.Forms.Button
    Public WithEvents Text2 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Text1 sits beside the paper label Label1 and is 40 pixels wide. Text2 is 60 pixels wide and
    ''' follows the "1/" scale label, so it takes only the denominator of the scale.
    ''' </summary>
    Public WithEvents Text1 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' List1 uses SelectionMode.MultiExtended, so Shift and Ctrl clicks can select several items at
    ''' once. Its selection can therefore hold more than one entry, which matches the plural sheets
    ''' in Command1's caption.
    ''' </summary>
    Public WithEvents List1 As System.Windows.Forms.ListBox
    ''' <summary>
    ''' The caption asks to convert the selected sheets, tying this button to the multi-selection in
    ''' List1.
    ''' </summary>
    Public WithEvents Command1 As System.Windows.Forms.Button
    Public WithEvents Label11 As System.Windows.Forms.Label
    Public WithEvents Label10 As System.Windows.Forms.Label
    Public WithEvents Label12 As System.Windows.Forms.Label
    Public WithEvents Label9 As System.Windows.Forms.Label
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    ''' <summary>
    ''' Drive1, Dir1 and File1 are the VB6 compatibility list boxes. They are the reason the program
    ''' references Microsoft.VisualBasic.Compatibility.
    ''' </summary>
    Public WithEvents Drive1 As Microsoft.VisualBasic.Compatibility.VB6.DriveListBox
    ''' <summary>
    ''' Drive1, Dir1 and File1 are stacked in one 170-pixel column at y 8, 34 and 136. A DirListBox
    ''' does not follow a DriveListBox by itself, and a FileListBox does not follow a DirListBox, so
    ''' any link between them has to be made in code.
    ''' </summary>
    Public WithEvents Dir1 As Microsoft.VisualBasic.Compatibility.VB6.DirListBox
    Public WithEvents File1 As Microsoft.VisualBasic.Compatibility.VB6.FileListBox
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents Label7 As System.Windows.Forms.Label
    ''' <summary>
    ''' CheckBox1 is laid out at the same x of 374 as Label1, Label2 and Command1, under the two
    ''' text boxes.
    ''' </summary>
    Public WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Public WithEvents Label56 As System.Windows.Forms.Label
    Public WithEvents Label57 As System.Windows.Forms.Label
    Public WithEvents Label55 As System.Windows.Forms.Label
    Public WithEvents Label54 As System.Windows.Forms.Label
    Public WithEvents Label13 As System.Windows.Forms.Label
    Public WithEvents Label14 As System.Windows.Forms.Label
	'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
	'Windows フォーム デザイナを使用して変更できます。
	'コード エディタを使って変更しないでください。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.Drive1 = New Microsoft.VisualBasic.Compatibility.VB6.DriveListBox
		Me.Dir1 = New Microsoft.VisualBasic.Compatibility.VB6.DirListBox
		Me.File1 = New Microsoft.VisualBasic.Compatibility.VB6.FileListBox
		Me.List1 = New System.Windows.Forms.ListBox
		Me.Label1 = New System.Windows.Forms.Label
		Me.Text1 = New System.Windows.Forms.TextBox
		Me.Label2 = New System.Windows.Forms.Label
		Me.Text2 = New System.Windows.Forms.TextBox
		Me.CheckBox1 = New System.Windows.Forms.CheckBox
		Me.Command1 = New System.Windows.Forms.Button
		Me.Text3 = New System.Windows.Forms.TextBox
		Me.Text4 = New System.Windows.Forms.TextBox
		Me.Label9 = New System.Windows.Forms.Label
		Me.Label6 = New System.Windows.Forms.Label
		Me.SuspendLayout()
		Me.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.MaximizeBox = False
		Me.Text = "TextLayoutForm"
		Me.ClientSize = New System.Drawing.Size(560, 322)
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Name = "TextLayoutForm"
		Me.Drive1.Location = New System.Drawing.Point(8, 8)
		Me.Drive1.Size = New System.Drawing.Size(170, 20)
		Me.Drive1.TabIndex = 0
		Me.Drive1.Name = "Drive1"
		Me.Dir1.Location = New System.Drawing.Point(8, 34)
		Me.Dir1.Size = New System.Drawing.Size(170, 96)
		Me.Dir1.TabIndex = 1
		Me.Dir1.Name = "Dir1"
		Me.File1.Location = New System.Drawing.Point(8, 136)
		Me.File1.Size = New System.Drawing.Size(170, 96)
		Me.File1.TabIndex = 2
		Me.File1.Name = "File1"
		Me.List1.Location = New System.Drawing.Point(186, 8)
		Me.List1.Size = New System.Drawing.Size(180, 224)
		Me.List1.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
		Me.List1.TabIndex = 3
		Me.List1.Name = "List1"
		Me.Label1.Text = "用紙（A）"
		Me.Label1.Location = New System.Drawing.Point(374, 11)
		Me.Label1.Size = New System.Drawing.Size(80, 16)
		Me.Label1.Name = "Label1"
		Me.Text1.Location = New System.Drawing.Point(460, 8)
		Me.Text1.Size = New System.Drawing.Size(40, 19)
		Me.Text1.TabIndex = 4
		Me.Text1.Name = "Text1"
		Me.Label2.Text = "縮尺　１／"
		Me.Label2.Location = New System.Drawing.Point(374, 37)
		Me.Label2.Size = New System.Drawing.Size(80, 16)
		Me.Label2.Name = "Label2"
		Me.Text2.Location = New System.Drawing.Point(460, 34)
		Me.Text2.Size = New System.Drawing.Size(60, 19)
		Me.Text2.TabIndex = 5
		Me.Text2.Name = "Text2"
		Me.CheckBox1.Text = "細尺"
		Me.CheckBox1.Location = New System.Drawing.Point(374, 60)
		Me.CheckBox1.Size = New System.Drawing.Size(170, 20)
		Me.CheckBox1.TabIndex = 6
		Me.CheckBox1.Name = "CheckBox1"
		Me.Command1.Text = "選択したシートを変換"
		Me.Command1.Location = New System.Drawing.Point(374, 88)
		Me.Command1.Size = New System.Drawing.Size(176, 40)
		Me.Command1.TabIndex = 7
		Me.Command1.Name = "Command1"
		Me.Text3.ReadOnly = True
		Me.Text3.Location = New System.Drawing.Point(374, 140)
		Me.Text3.Size = New System.Drawing.Size(176, 19)
		Me.Text3.TabStop = False
		Me.Text3.Name = "Text3"
		Me.Text4.ReadOnly = True
		Me.Text4.Location = New System.Drawing.Point(374, 166)
		Me.Text4.Size = New System.Drawing.Size(176, 19)
		Me.Text4.TabStop = False
		Me.Text4.Name = "Text4"
		Me.Label9.Location = New System.Drawing.Point(8, 240)
		Me.Label9.Size = New System.Drawing.Size(544, 48)
		Me.Label9.Name = "Label9"
		Me.Label6.Location = New System.Drawing.Point(8, 290)
		Me.Label6.Size = New System.Drawing.Size(544, 28)
		Me.Label6.Name = "Label6"
		Me.Controls.Add(Drive1)
		Me.Controls.Add(Dir1)
		Me.Controls.Add(File1)
		Me.Controls.Add(List1)
		Me.Controls.Add(Label1)
		Me.Controls.Add(Text1)
		Me.Controls.Add(Label2)
		Me.Controls.Add(Text2)
		Me.Controls.Add(CheckBox1)
		Me.Controls.Add(Command1)
		Me.Controls.Add(Text3)
		Me.Controls.Add(Text4)
		Me.Controls.Add(Label9)
		Me.Controls.Add(Label6)
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
#End Region
    ''' <summary>
    ''' A Boolean field starts as False, and being Public, it can be read or set from outside the
    ''' form.
    ''' </summary>
    Public GBLINCANCELFLAG As Boolean
    ''' <summary>
    ''' The Excel process is started here, as a field initializer, so it runs on every construction
    ''' of this form, after MyBase.New and before InitializeComponent. If CreateObject cannot create
    ''' Excel.Application, it throws and the form is never built. xlApp and the fields below are
    ''' late-bound Object, so every Excel member call is resolved at run time.
    ''' </summary>
    Dim xlApp As Object = CreateObject("Excel.Application")
    ''' <summary>
    ''' This holds the Workbooks collection of the same Excel instance. It must be declared after
    ''' xlApp, because field initializers run in textual order and xlApp must already be set when
    ''' this line runs.
    ''' </summary>
    Dim xlBook As Object = xlApp.Workbooks
    ''' <summary>
    ''' Unlike xlApp and xlBook, xlSheet and _shape are not bound at construction: both start as
    ''' Nothing, and _excelVersion starts at 0.
    ''' </summary>
    Dim xlSheet As Object = Nothing
    Dim _shape As Object
    Dim _excelVersion As Single

    ''' <summary>
    ''' Late binding gives no access to the Excel enumerations, so the numeric values Excel expects
    ''' are declared here by hand. For example, XLCENTER is passed where Excel wants xlCenter,
    ''' -4108.
    ''' </summary>
    Public Const XLBOTTOM As Integer = -4107
    Public Const XLCENTER As Integer = -4108
    Public Const XLLEFT As Integer = -4131
    Public Const XLRIGHT As Integer = -4152
    Public Const XLTOP As Integer = -4160
    Public Const XLUPWARD As Integer = -4171
    Public Const XLDOWNWARD As Integer = -4170
    Public Const XLVERTICAL As Integer = -4166
    Public Const XLHORIZONTAL As Integer = -4128
    Public Const XLDISTRIBUTED As Integer = -4117
    Public Const XLFREEFLOATING As Integer = 3
    ''' <summary>
    ''' The edge values run Left 7, Top 8, Bottom 9, Right 10, a different order from the
    ''' declarations. A loop from 7 to 10 would still visit all four outer edges.
    ''' </summary>
    Public Const XLEDGETOP As Integer = 8
    Public Const XLEDGELEFT As Integer = 7
    Public Const XLEDGEBOTTOM As Integer = 9
    Public Const XLEDGERIGHT As Integer = 10
    ''' <summary>
    ''' XLTORIGHT and XLDOWN are Excel direction values of the kind taken by Range.End, for moving
    ''' across a row or down a column.
    ''' </summary>
    Public Const XLTORIGHT As Integer = -4161
    Public Const XLDOWN As Integer = -4121
    Public Const XLGENERAL As Integer = 1
    ''' <summary>
    ''' This has the same value, 7, as XLEDGELEFT. They belong to different Excel enumerations, so
    ''' only the argument position decides which meaning Excel applies.
    ''' </summary>
    Public Const XLCENTERACROSSSELECTION As Integer = 7
    Public Const XLJUSTIFY As Integer = -4130
    ''' <summary>
    ''' XLNONE, -4142, is Excel's value for no fill or no line, and it is shared by several Excel
    ''' enumerations.
    ''' </summary>
    Public Const XLNONE As Integer = -4142
    ''' <summary>
    ''' The diagonal border indices 5 and 6 sit just below the edge indices 7 to 10 in the same
    ''' Borders index range.
    ''' </summary>
    Public Const XLDIAGONALUP As Integer = 6
    Public Const XLDIAGONALDOWN As Integer = 5
    ''' <summary>
    ''' These three are Excel phonetic character types for reading guides. Excel takes the number
    ''' only, so each must keep its exact value.
    ''' </summary>
    Public Const XLKATAKANAHALF As Integer = 0
    Public Const XLKATAKANA As Integer = 1
    ''' <summary>
    ''' XLMEDIUM, -4138, is Excel's medium border weight, not a phonetic character type, although it
    ''' is declared among them.
    ''' </summary>
    Public Const XLMEDIUM As Integer = -4138
    Public Const XLHIRAGANA As Integer = 2

    ''' <summary>
    ''' XLLASTCELL, 11, is Excel's SpecialCells value for the last used cell of a sheet.
    ''' </summary>
    Public Const XLLASTCELL As Integer = 11

    Private CANCELMEMO As Short
    Private SHNAME As String
    Private ProgressMarks As String
    Private _warningText As String
    Private KEISW As Short
    Private _listIndex As Short
    Private _selectedSheetCount As Short
    Private NAKANUKI As Short
    ''' <summary>
    ''' In Visual Basic the number in an array declaration is the upper bound, so _extensions has
    ''' three slots, indices 0 to 2.
    ''' </summary>
    Private _extensions(2) As String
    ''' <summary>
    ''' This gives 1000 Short entries, indices 0 to 999. Index 1000 would throw
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private _sheetIndices(999) As Short
    Private _versionTag As String
    Private InnerIndex As Short
    Private CurrentIndex As Short
    Private ScratchShort As Short
    Private PreviousWidth As Single
    Private CharAdvance As Single
    Private _scratchOne As Single
    Private _scratchTwo As Single
    Private Angle As Single
    Private _lookupKey As String
    Private CurrentLine As String
    Private GALL As String
    ''' <summary>
    ''' _fieldValues holds 11 strings, indices 0 to 10, and each starts as Nothing.
    ''' </summary>
    Private _fieldValues(10) As String
    Private _fieldCount As Short
    Private _commaPosition As Short
    Private _outputTypeCount As Short
    Private ENDM As Short
    Private _progressCounter As Short
    Private _displayText As String
    ''' <summary>
    ''' XWIDE and YWIDE are Short, so they hold whole numbers from -32768 to 32767. With integer
    ''' overflow checks on, a larger value raises OverflowException.
    ''' </summary>
    Private XWIDE As Short 'CADの横幅
    Private GroupCode As Short
    Private YWIDE As Short 'CADの縦幅
    Private _shapeHeight As Single 'NEWの高さ
    Private _shapeTop As Single
    Private _shapeLeft As Single
    Private _shapeWidth As Single 'NEWの幅
    Private _rotation As Single
    Private FlipVertical As Short
    Private FlipHorizontal As Short
    Private _entityType As String
    ''' <summary>
    ''' X and Y are Short, not Single, so a fractional value assigned to them is rounded to the
    ''' nearest whole number.
    ''' </summary>
    Private X As Short
    Private _closedFlag As Short
    Private PointCount As Short
    Private Y As Short
    ''' <summary>
    ''' PointsX and PointsY are declared with the same bound, 1001 entries each, so an index valid
    ''' in one is valid in the other.
    ''' </summary>
    Private PointsX(1000) As Single
    Private PointsY(1000) As Single
    Private StartX2 As Single
    Private StartY2 As Single
    Private EndX As Single
    Private EndY As Single
    Private SxfTempPath As String
    Private DxfTempPath As String
    Private DxfOutputEnabled As Short
    Private ZENHAN As Short
    Private TEIGICUT As Short
    Private BlackWhiteMode As Short
    Private YOUSHI As Short
    Private NURISW As Short
    Private PCUT As Short
    Private _lineBreak As Short
    Private HANKAKU As Short
    Private FURIGANA As Short
    Private SxfOutputEnabled As Short
    Private CELLNURI As Short
    Private FONTA As Short
    Private _rotate90 As Short
    Private SEIDOK As Single
    Private SEIDOM As Single
    Private _lineCorrection As Short
    Private KETUSET As Short
    Private PRFONTN As Short
    Private _tableBoxSpacing As Single
    Private XOffset As Single
    Private TATEPICH As Single
    Private OriginY As Single
    Private TextWidth2 As Single
    Private OriginX As Single
    Private HorizontalRatio1 As Single
    Private HorizontalRatio2 As Single
    Private VerticalRatio1 As Single
    Private VerticalRatio2 As Single
    Private YOKOPICH As Single
    Private YOffset As Single
    Private CircleRatio As Single
    ''' <summary>
    ''' DxfLineStyles, DxfLineStyleCodes, DxfLineNames and SxfLineStyleCodes all use indices 0 to 8
    ''' and share that range.
    ''' </summary>
    Private DxfLineStyles(8) As String
    ''' <summary>
    ''' AUTOFON has 7 entries, 0 to 6.
    ''' </summary>
    Private AUTOFON(6) As String
    ''' <summary>
    ''' LayerNames, LAYX and LAYCUT all run 0 to 18, 19 entries each.
    ''' </summary>
    Private LayerNames(18) As String
    ''' <summary>
    ''' LineWeightCodes has 6 entries, 0 to 5, while LineWeightStrings below has 11, so the two
    ''' ranges do not match.
    ''' </summary>
    Private LineWeightCodes(5) As Short
    ''' <summary>
    ''' PRFONT is two-dimensional, 2 by 31: the first index is 0 or 1 and the second runs 0 to 30.
    ''' </summary>
    Private PRFONT(1, 30) As String
    Private LayerCount As Short
    Private OUTLY As Short
    Private LayerSeq As Short
    Private LAYX(18) As Short
    Private LAYCUT(18) As Short
    Private _dxfLayer As String
    ''' <summary>
    ''' ColourNames and DxfColorCodes both run 0 to 256, 257 entries each, so one index can address
    ''' both.
    ''' </summary>
    Private ColourNames(256) As String
    Private NURIC As Short
    Private SXLCQ1 As Short
    Private ColourCount As Short
    Private NURILC As Short
    Private DxfColor As Short
    Private DxfColorCodes(256) As Short
    ''' <summary>
    ''' StyleNames has 21 entries, 0 to 20.
    ''' </summary>
    Private StyleNames(20) As String
    Private SxfLineStyleCodes(8) As Short
    Private LineWriteMode As Short
    Private SXLSQ1 As Short
    Private DxfLineStyleCodes(8) As Short
    Private DxfLineNames(8) As String
    Private _dxfLineStyle As String
    ''' <summary>
    ''' LineWeightStrings has 11 entries, 0 to 10.
    ''' </summary>
    Private LineWeightStrings(10) As String
    Private WEI1 As Short
    Private Weight As Short
    Private LineWeightIndex As Short
    ''' <summary>
    ''' FontNames has 101 entries, 0 to 100.
    ''' </summary>
    Private FontNames(100) As String
    ''' <summary>
    ''' DXFON and DXFONT both run 0 to 20, so the same index fits either.
    ''' </summary>
    Private DXFON(20) As String
    Private DXFONT(20) As Short
    Private DXFONN As Short
    Private ARCRY As Single
    Private _arcSweep As Single
    Private _arcStartAngle As Single
    Private ARCR As Single
    Private _arcCenterX As Single
    Private LengthFactorB As Single
    Private RunLength As Single
    Private CenterX As Single
    Private DrawX As Single
    Private DrawY As Single
    Private CenterY As Single
    Private LengthFactorA As Single
    Private LengthFactorC As Single
    Private ARCY As Single
    Private _angleResult As Single
    Private _arcEndAngle As Single
    Private ARCRX As Single
    Private RotationAngle As Single
    Private KAIM As Single
    Private ARCSX As Short
    Private ARCSY As Short
    Private CurrentFont As String
    Private LineBuffer As String
    Private GMAIN As String
    Private FeatureBuffer As String
    Private CodeText As String
    Private SxfRecordId As Integer
    Private KEISENSW As Short 'CADの線種を使用[1]しない[0]
    Private FigureFlag As Short 'CADの図形をそのまま読込[1] 図面枠の内側のみ[0]
    Private SavedValue As Short
    Private FontCount As Short ''SXFフォントデータ復活用
    Private RDIR As String
    Private RESFILE As String
    Private _driveLetter As String
    Private DrivePath As String
    Private WORKFILE As String
    Private INTAPURITA As Short
    Private HOUZIN As Short
    Private _circleLimitExtra As Single
    Private ONURI As Short
    Private CosRotation As Single
    Private SinRotation As Single
    ''' <summary>
    ''' OCC is declared with no bounds, so it is Nothing until it is given a size with ReDim.
    ''' Indexing it before that throws NullReferenceException.
    ''' </summary>
    Private OCC(,) As Single
    Private BeginArrowWidth As Short
    Private BeginArrowLength As Short
    Private _swapArrowLength As Short
    Private YASTYE As Short
    Private BeginArrowStyle As Short
    Private YASTY As Short
    Private _swapArrowWidth As Short
    Private YALE As Short
    Private EndArrowWidth As Short
    Private TextEndX As Single
    Private TextEndY As Single
    Private _savedStartAngle As Single
    Private ShapeX2 As Single
    Private ShapeX1 As Single
    Private ShapeY1 As Single
    Private ShapeY2 As Single
    Private _savedEndAngle As Single
    Private OHA As Single
    Private BoxBottom As Single
    Private BoxLeft As Single
    Private BoxRight As Single
    Private BoxTop As Single
    Private OWA As Single
    Private _adjStartPointX As Single
    Private _adjStartPointY As Single
    Private _adjEndPointX As Single
    Private _adjEndPointY As Single
    Private OutputCount As Short
    Private TXTUND As Short
    Private LLTYPE As Short '線種
    Private OBJTYPE As Short 'オブジェクトの種類
    Private OJJ As Short
    Private OBJ As String
    Private AspectX As Single
    Private OI3 As Single
    Private OI1 As Single
    Private OI2 As Single
    Private OI4 As Single
    Private AspectY As Single
    Private ERRMEMO As Integer
    ''' <summary>
    ''' SegmentTypes and the first dimension of OutputCoords both run 0 to 1000, so the same index
    ''' fits either.
    ''' </summary>
    Private SegmentTypes(1000) As Short
    ''' <summary>
    ''' OutputCoords has 1001 rows of two columns, indices 0 and 1.
    ''' </summary>
    Private OutputCoords(1000, 1) As Single
    Private SavedSegmentWeight As Short
    Private SavedDxfColor As Short
    ''' <summary>
    ''' FURIS runs 0 to 200, the same as the second index of FURINO, while FURIXY's second index
    ''' runs to 400.
    ''' </summary>
    Private FURIS(200) As String
    ''' <summary>
    ''' FURINO is 2 by 201 Short entries.
    ''' </summary>
    Private FURINO(1, 200) As Short
    ''' <summary>
    ''' FURIXY is 4 by 401 Single entries.
    ''' </summary>
    Private FURIXY(3, 400) As Single
    Private FURIGYOUM1 As Short
    Private FURICENT1 As Single
    Private FURICENT2 As Single
    Private FURIGR As Short
    Private FURISOU As String
    Private TXTALL As String '文字列(全角)連結
    Private FURIALL As String '文字列(半角混在)連結
    Private FURIMT As Short
    Private FURITYPE As Short
    Private FURINN As Short
    Private FURIMC As Short
    Private FURIP1 As Single
    Private FURIL1 As Single
    Private FURIST As Single
    Private FURIL2 As Single
    Private FURIP2 As Single
    Private SW1 As Short
    Private XMAX As Short
    Private XMIN As Short
    Private _matchPosition As Short
    Private XK As Short
    Private YK As Short
    Private _searchPosition As Short
    Private YMIN As Short
    Private YMAX As Short
    Private StateIndex As Short
    Private WLEN As Single
    Private XEA As Single
    Private XBA As Single
    Private TLEN As Single
    Private YBA As Single
    Private YEA As Single
    Private TLENA As Single
    Private TEXA As String
    ''' <summary>
    ''' TBUN holds 100 strings, 0 to 99.
    ''' </summary>
    Private TBUN(99) As String
    Private TGYON As Short
    Private TextGroupCount As Short
    Private YCELMAX As String
    Private YCEL As String
    Private XCEL As String
    Private XCELMAX As String
    Private CurrentChar As String
    Private STY1 As Short
    Private SavedAlignX As Short
    Private AlignY As Short
    Private AlignX As Short
    Private SavedAlignY As Short
    Private StyleType As Short
    Private ZOKU As Integer
    Private LS As String
    Private SINKAI As Single
    Private CELW As Single
    Private CELX As Single
    Private CELY As Single
    Private CELH As Single
    Private COSKAI As Single
    Private SX As String
    Private SY As String
    Private CY2 As Short
    Private CY1 As Short
    Private CX1 As Short
    Private CX2 As Short
    Private TATE As Short
    Private CX As Short
    Private CY As Short
    Private SXFFILE As String
    Private FONTSTY As String
    Private DXFFILE As String
    Private TextContent As String
    Private FONTSIZ As Single
    Private FONTPOZX As Integer
    Private FONTPOZY As Integer
    Private TEXFUTO As Short
    Private TEXITA As Short
    Private DYCL As Single
    Private DTLEN As Single
    Private SLLA As Single
    Private SegmentAdvance As Single
    Private DxEndX As Single
    Private DxStartX As Single
    Private StartX As Single
    Private StartY As Single
    Private DxStartY As Single
    Private DxEndY As Single
    Private SegmentCharFactor As Single
    Private STLEN As Single
    Private CellOffsetX As Single
    Private CharWidth As Single
    Private SDTEX As String
    Private TextWidth As Single
    Private TextHeight As Single
    Private FURIYOUTW As Single
    Private DTPICH As Single
    Private SUMILA As Single
    Private STPICH As Single
    Private FitFactor As Single
    Private SegmentCharCount As Short
    Private YTEIGICOLN As Short
    Private HatchCount As Short
    Private MH8 As Short
    Private MH4 As Short
    Private MH6 As Short
    Private MH2 As Short
    Private ReferenceSwitch As Short
    Private KARICOL As Short
    ''' <summary>
    ''' YTEIG3 is 4 by 257, so its second index has the same 0 to 256 range as ColourNames.
    ''' </summary>
    Private YTEIG3(3, 256) As Short
    Private INGI As Single
    Private TEXTSTY As String
    Private RANG As String
    Private RANG1 As String
    Private OWS As Single
    Private OLS As Single
    Private OTS As Single
    Private OHS As Single
    Private LineVisible As Short
    Private PlacementRow As Short
    Private PlacementColumn As Short
    Private _colorValue As Integer
    ''' <summary>
    ''' R has a single element, index 0.
    ''' </summary>
    Private R(0) As Short
    ''' <summary>
    ''' RGB3 has four Integer entries, indices 0 to 3.
    ''' </summary>
    Private RGB3(3) As Integer
    Private TPICH2 As Single
    Private ScaledSpacing As Single
    Private TPICH1 As Single
    Private ITAHOSEI As Single
    Private FileName As String
    Private MAINTH As Single
    Private FURITH As Single
    Private MAINFONT As String
    Private FURIFONT As String
    Private MAINCOL As Short
    Private MAINFUTO As Short
    Private MAINITA As Short
    Private FURIITA As Short
    Private FURIFUTO As Short
    Private FURICOL As Short
    Private TXTKAI As Single
    Private TXTFIT As Short
    Private StrikeFlag As Short
    Private CharFactorC As Single
    Private CharFactorA As Single
    Private SpacingFactor1 As Single
    Private SpacingFactor2 As Single
    Private CharFactorB As Single
    Private LineLengthFactor As Single
    Private TEXTN As Short
    Private CharCode As Short
    Private TEXIND As Short
    Private INDPOINT As Short
    Private CELSITA As Short
    Private CELMIGI As Short
    Private ASIZE As Short
    Private MPICH As Single
    Private SavedStartX As Single
    Private SX1 As Single
    Private SY1 As Single
    Private SavedStartY As Single
    Private STANFONT As String
    Private STANFONTSIZE As Single
    Private SFO As Short
    Private JOBG As Short
    Private OBJALLNN As Short
    Private JobCount As Short
    Private CELLNURIN As Short
    ''' <summary>
    ''' CELNURIC is 4 by 1001 Short entries.
    ''' </summary>
    Private CELNURIC(3, 1000) As Short
    ''' <summary>
    ''' ComponentUsage, PX, PY, CE and KETU are declared with no bounds, so each is Nothing until
    ''' ReDim gives it a size. CE is three-dimensional.
    ''' </summary>
    Private ComponentUsage(,) As Short
    Private PX(,) As Single
    Private PY(,) As Single
    Private CE(,,) As Short
    Private KETU(,) As String
    Private KYUSEIKAIGYOU As Short
    Private GOKAN As Short
    Private FREEX As Short
    Private FREEY As Short
    Private FREEN As Short
    Private FREEC As Short
    Private FREEA As Short
    Private FigureCount As Short
    Private Acad2000Flag As Short
    Private Acad2000Handle As Short
    Private STROKEFONT As Short
    Private DxWeight As Short
    Private SavedDxWeight As Short
    Private ZUTEXTSW As Short
    Private ZUTEXTL As Single
    Private ZUTEXTR As Single
    Private ZUTEXTB As Single
    Private ZUTEXTT As Single
    Private XCA As Single
    Private YCA As Single
    ''' <summary>
    ''' The time is read once, when the form is constructed. SEIREKI and KONGETU keep that year and
    ''' month for the life of the form, even if it stays open past a month end. dtNow must stay
    ''' declared above them: moved below, it would still be the default DateTime when they read it,
    ''' and they would get year 1, month 1.
    ''' </summary>
    Private dtNow As DateTime = Date.Now
    ''' <summary>
    ''' Year is narrowed to Short implicitly. Any four-digit year fits within the Short maximum of
    ''' 32767.
    ''' </summary>
    Private SEIREKI As Short = dtNow.Year
    ''' <summary>
    ''' KONGETU reads the same dtNow value as SEIREKI, so year and month always agree. Reading
    ''' Date.Now twice could, just before midnight on 31 December, pair the old year with January.
    ''' </summary>
    Private KONGETU As Short = dtNow.Month
    ''' <summary>
    ''' SHOUMINEN, SHOUMITUKI and RENKA have no initializer and start at 0.
    ''' </summary>
    Private SHOUMINEN As Integer
    Private SHOUMITUKI As Integer
    Private RENKA As Integer
    ''' <summary>
    ''' RENKAM is a Public constant of 0, fixed when the code is compiled.
    ''' </summary>
    Public Const RENKAM As Integer = 0

End Class
