' Loads drawing and text-output settings into the form's shared fields by hard-coding defaults,
' probing for a reference DXF beside DrivePath to pick the font and DXF-version defaults, and then
' reading the RESFILE settings file as comma-separated "KEY,value[,value]" lines. GOSUBO7 splits
' each line into _fieldValues and _fieldCount, which the key dispatch in GOSUBOF1S then reads.
' GOSUBSUBETE grows the PRFONT font-pair table when a font line's value contains "全て". These
' routines share CurrentLine, CurrentIndex and _lookupKey as scratch state, so each overwrites
' what the others left there.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Class TextLayoutForm
	Inherits System.Windows.Forms.Form
	
	'------- 共通項目 -------
	
	' KEISEN用　MOJI用　SEIDO
	
	
	
	'サブルーチン
	
	Private Sub GOSUBOF1S()
		If True Then
			' 丸め　 2008.03.24
			OriginY = 50
			OriginX = 50
			
			
			TEIGICUT = 1
			
			
			YOffset = 0.5
			XOffset = 1
			ZENHAN = 1
			DxfOutputEnabled = 1
			SxfOutputEnabled = 1
			Scale = 1
			YOUSHI = 3
			XWIDE = 420
			YWIDE = 297
			If RENKA = 1 Then
				YOUSHI = 1
				XWIDE = 841
				YWIDE = 594
			End If
			_lineCorrection = 1
		End If
		
		' DXFVER= 2012.1.12
		Try
			' Only whether the reference DXF opens matters, since channel 2 is closed at once; any
			' failure lands in the Catch and selects the AUTOFON stroke-font defaults with the
			' rotate, FONTA and Acad2000Flag flags cleared.
			FileOpen(2, DrivePath & "参照.DXF", OpenMode.Input) '40 7 2012.8.13
			FileClose(2)
			PRFONTN = 3
			PRFONT(0, 1) = "ＭＳ 明朝"
			PRFONT(1, 1) = "ＭＳ 明朝"
			PRFONT(0, 2) = "ＭＳ Ｐ明朝"
			PRFONT(1, 2) = "ＭＳ 明朝"
			PRFONT(0, 3) = "全て"
			PRFONT(1, 3) = "ＭＳ ゴシック"
			_rotate90 = 1
			FONTA = 1
			Acad2000Flag = 1
			
		Catch
			AUTOFON(1) = "HTEXT" '40  8
			AUTOFON(2) = "MONOTXT"
			AUTOFON(3) = "BIGFONT" '2012.7.21
			AUTOFON(4) = "VTEXT" '40 1 2012.1.30
			AUTOFON(5) = "MONOTXT"
			AUTOFON(6) = "BIGFONT" '2012.7.21
			_rotate90 = 0
			FONTA = 0
			Acad2000Flag = 0
		End Try
		
		' With no settings file named, the defaults are applied again, including cell fill and all
		' four size ratios at 1.
		If RESFILE = "" Then
			'環境ファイル（名前を指定して以外は、デフォルトと同じにする
			OriginY = 50
			OriginX = 50
			TEIGICUT = 1
			YOffset = 0.5
			XOffset = 1
			ZENHAN = 1
			PRFONTN = 3
			PRFONT(0, 1) = "ＭＳ 明朝"
			PRFONT(1, 1) = "ＭＳ 明朝"
			PRFONT(0, 2) = "ＭＳ Ｐ明朝"
			PRFONT(1, 2) = "ＭＳ 明朝"
			PRFONT(0, 3) = "全て"
			PRFONT(1, 3) = "ＭＳ ゴシック"
			CELLNURI = 1
			HorizontalRatio1 = 1
			HorizontalRatio2 = 1
			VerticalRatio1 = 1
			VerticalRatio2 = 1
			DxfOutputEnabled = 1
			SxfOutputEnabled = 1
			
		Else
			'***************************************
			PRFONTN = 0
			' PRFONTN was reset just above, so the font table is rebuilt only from font lines in
			' the file. Lines are read on channel 1 in a GoTo loop through L1 until EOF.
			FileOpen(1, RESFILE, OpenMode.Input) '40 7
L1: 
			If EOF(1) Then
				' End-of-file finalisation: a missing or failed DXF version clears rotation and
				' FONTA, any AUTOFON(1) value forces stroke fonts, and ratios left at 0 become 1
				' so later scaling never multiplies by zero.
				If Acad2000Flag < 1 Then
					_rotate90 = 0
					FONTA = 0
				End If
				'2012.7.7
				If AUTOFON(1) > "" Then
					_rotate90 = 0
					FONTA = 0
					STROKEFONT = 1 ' 2013.12.3
				End If
				If HorizontalRatio1 = 0 Then HorizontalRatio1 = 1
				If HorizontalRatio2 = 0 Then HorizontalRatio2 = 1
				If VerticalRatio1 = 0 Then VerticalRatio1 = 1
				If VerticalRatio2 = 0 Then VerticalRatio2 = 1
				FileClose(1)
				GoTo L3
				
			Else
				CurrentLine = LineInput(1) '40 7
				
				' Blank lines and lines starting with "*" or "'" are skipped as comments.
				If CurrentLine = "" Or Strings.Left(CurrentLine, 1) = "*" Or Strings.Left(CurrentLine, 1) = "'" Then
					' コメント行にも対応 40 0 2012.8.1
				Else
					
					If Strings.Left(CurrentLine, 3) = "END" Then
						ENDM = 1
					Else
						GALL = CurrentLine
						_fieldCount = 1
						' GOSUBO7 overwrites CurrentLine with the last field, which is why the key
						' is taken back from _fieldValues(1) below.
						GOSUBO7()
						
						'ここにメイン作業を書く
						If _fieldCount >= 2 Then
							CurrentLine = _fieldValues(1)
							'*** 作業 ******
							If CurrentLine = "HYOUZI" Then
								_displayText = _fieldValues(2)
							ElseIf ENDM = 1 Then
								
								'SXFTMP'
							ElseIf CurrentLine = "SXFTMP" Then
								SxfTempPath = _fieldValues(2)
								'DXFTMP'
							ElseIf CurrentLine = "DXFTMP" Then
								DxfTempPath = _fieldValues(2)
								'nakaCの値(1または2)を-1し nakaASカット時
								'実図拡大時は１となり、それ以外は0となる
								' 2012.7.21
							ElseIf CurrentLine = "NURISW" Then ' 2013.12.20
								' A stored 1 becomes 0 and a 2 becomes 1.
								NURISW = Abs(Val(_fieldValues(2))) - 1
							ElseIf CurrentLine = "CELLNURI" Then
								CELLNURI = Abs(Val(_fieldValues(2))) 'DWG
							ElseIf CurrentLine = "FONT@" Then
								FONTA = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "@-90" Then
								_rotate90 = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "DXFVER" Then
								Acad2000Flag = Abs(Val(_fieldValues(2))) '40 4
								' Both outcomes jump straight back to L1, so a DXFVER line never
								' reaches the font handling below; a missing reference DXF leaves
								' the flag at -1, which counts as below 1 at end of file.
								If Acad2000Flag = 1 Then
									' Openするファイルを間違えてた!!orz. 40 0 2012.1.30
									Try
										FileOpen(2, DrivePath & "参照.DXF", OpenMode.Input)
										FileClose(2) '40 7 2012.8.13
										GoTo L1
									Catch
										Acad2000Flag = -1
										GoTo L1
									End Try
									
								End If
								
							ElseIf CurrentLine = "YOUSHI" Then  'DWG
								YOUSHI = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "SC=1/" Then
								Scale = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "PCUT" Then
								PCUT = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "B/W" Then
								BlackWhiteMode = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "KAIGYOU" Then
								_lineBreak = Abs(Val(_fieldValues(2))) '40 8 40 0 2012.5.30
							ElseIf CurrentLine = "TEIGICUT" Then
								TEIGICUT = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "HANKAKU" Then
								HANKAKU = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "ZENHAN" Then
								ZENHAN = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "FURIGANA" Then
								FURIGANA = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "DXF" Then
								DxfOutputEnabled = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "SXF" Then
								SxfOutputEnabled = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "KEISEN" Then
								SEIDOK = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "MOZI" Then
								SEIDOM = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "KETUGOU" Then
								KETUSET = Abs(Val(_fieldValues(2))) '40 8
								'●
							ElseIf CurrentLine = "MOZIW" Then
								TextWidth2 = Abs(Val(_fieldValues(2))) '40 8
								'●
							ElseIf CurrentLine = "UE" Then
								OriginY = Abs(Val(_fieldValues(2))) '40 8
								'▲
							ElseIf CurrentLine = "HIDARI" Then
								OriginX = Abs(Val(_fieldValues(2))) '40 8
							ElseIf CurrentLine = "SIZEH1" Then
								' Values are percentages, e.g. "SIZEH1,150" gives a ratio of 1.5.
								HorizontalRatio1 = Abs(Val(_fieldValues(2))) / 100
								'設定値=*100
							ElseIf CurrentLine = "SIZEH2" Then
								HorizontalRatio2 = Abs(Val(_fieldValues(2))) / 100
								'設定値=*100
							ElseIf CurrentLine = "SIZEV1" Then
								VerticalRatio1 = Abs(Val(_fieldValues(2))) / 100
								'設定値=*100
							ElseIf CurrentLine = "SIZEV2" Then
								VerticalRatio2 = Abs(Val(_fieldValues(2))) / 100
								'設定値=*100
							ElseIf CurrentLine = "YOKO" Then
								YOKOPICH = Abs(Val(_fieldValues(2))) / 100
							ElseIf CurrentLine = "TATE" Then
								TATEPICH = Abs(Val(_fieldValues(2))) / 100
								'▲
							ElseIf CurrentLine = "ZYOUGE" Then
								YOffset = Abs(Val(_fieldValues(2)))
								'▲
							ElseIf CurrentLine = "SAYUU" Then
								XOffset = Abs(Val(_fieldValues(2)))
								'▲
							Else
								
								'*************************************************************************************'
								
								' 2013.12.2
								For CurrentIndex = 1 To 7
									_lookupKey = "LINE" & Format(CurrentIndex, "#")
									If CurrentLine = _lookupKey Then
										' Slots are shifted by one, so LINE1 fills
										' DxfLineStyles(2) and LINE7 fills DxfLineStyles(8).
										DxfLineStyles(CurrentIndex + 1) = _fieldValues(2)
										GoTo L1
									End If
								Next CurrentIndex
								
								' 2013.12.2
								For CurrentIndex = 1 To 6
									_lookupKey = "FONT" & Format(CurrentIndex, "#")
									If CurrentLine = _lookupKey Then
										AUTOFON(CurrentIndex) = _fieldValues(2)
										GoTo L1
									End If
								Next CurrentIndex
								
								' 2013.12.2
								For CurrentIndex = 1 To 9
									_lookupKey = "LAYER" & Format(CurrentIndex, "#")
									If CurrentLine = _lookupKey Then
										LayerNames(CurrentIndex) = _fieldValues(2)
										GoTo L1
									End If
								Next CurrentIndex
								
								' 2013.12.2
								For CurrentIndex = 1 To 5
									_lookupKey = "LW" & Format(CurrentIndex, "#")
									If CurrentLine = _lookupKey Then
										' Unlike most keys, LW values keep their sign because Abs
										' is not applied.
										LineWeightCodes(CurrentIndex) = Val(_fieldValues(2))
										GoTo L1
									End If
								Next CurrentIndex
								
								If CurrentLine = "TBOXKAI" Then
									_tableBoxSpacing = Abs(Val(_fieldValues(2)))
								ElseIf CurrentLine = "CIRCLE" Then
									CircleRatio = Abs(Val(_fieldValues(2)))
								ElseIf CurrentLine = "KEISENICH" Then
									_lineCorrection = Abs(Val(_fieldValues(2)))
								Else
									
									' LAYER10 to LAYER18 are checked only after the other named
									' keys; Format with "#" yields "10" to "18".
									For CurrentIndex = 10 To 18
										_lookupKey = "LAYER" & Format(CurrentIndex, "#")
										If CurrentLine = _lookupKey Then
											LayerNames(CurrentIndex) = _fieldValues(2)
											GoTo L1
										End If
									Next CurrentIndex
									
								End If
								
								' 2014.1.6
							End If
							
							' Any key that was not matched above, or was ignored after END, is
							' stored as a font entry only if it contains "フォント".
							If InStr(CurrentLine, "フォント") = 0 Then GoTo L1
							If InStr(_fieldValues(2), "全て") > 0 Then GOSUBSUBETE()
							PRFONTN = PRFONTN + 1
							PRFONT(0, PRFONTN) = _fieldValues(2)
							' Clearing field 3 keeps a stale third value from an earlier line out
							' of the new pair.
							If _fieldCount < 3 Then _fieldValues(3) = ""
							PRFONT(1, PRFONTN) = _fieldValues(3)
							
						End If
						
						
					End If '終
					
				End If
				
				GoTo L1
			End If
		End If
		
L3: 
	End Sub
	''' <summary>
	''' Adds a self-mapping pair for each target font in column 1 that no entry lists in column 0.
	''' The outer bound is fixed when the loop starts, so appended pairs are not revisited. For
	''' example, with (A→B) and (C→A), B is missing and (B,B) is appended, while A is found, giving
	''' a count of 3.
	''' </summary>
	Private Sub GOSUBSUBETE()
		For CurrentIndex = 1 To PRFONTN
			_lookupKey = PRFONT(1, CurrentIndex)
			For InnerIndex = 1 To PRFONTN
				If _lookupKey = PRFONT(0, InnerIndex) Then GoTo L9
			Next InnerIndex
			PRFONTN = PRFONTN + 1
			PRFONT(0, PRFONTN) = _lookupKey '40 8
			PRFONT(1, PRFONTN) = _lookupKey '40 8
L9: 
		Next CurrentIndex
		
	End Sub
	Private Sub GOSUBO7()
L2: 
		' Splits GALL in place, consuming it, into trimmed fields stored from index _fieldCount
		' upward. For example, "UE, 30" gives "UE" and "30" with a count of 2, and a trailing
		' comma adds an empty last field.
		_commaPosition = InStr(GALL, ",")
		If _commaPosition = 0 Then
			CurrentLine = Trim(GALL)
			_fieldValues(_fieldCount) = CurrentLine
			Exit Sub
		End If
		
		CurrentLine = Trim(Mid(GALL, 1, _commaPosition - 1)) '40 8
		_fieldValues(_fieldCount) = CurrentLine
		_fieldCount = _fieldCount + 1
		GALL = Mid(GALL, _commaPosition + 1, Len(GALL) - _commaPosition) '40 8
		GoTo L2
	End Sub
End Class
