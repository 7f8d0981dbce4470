' Writes the header, tables and entity section of the output DXF on file number 2. When
' Acad2000Flag is 1 it copies a template DXF from file 1 as pairs of code and value lines,
' patching header variables, linetype, layer and text style records. It then drops the template's
' entities, splices in entity pairs from a temp file with fresh hex handles, and copies the rest
' of the template. Otherwise it builds the tables through the Write helpers and DXCOPY. Files 1, 2
' and 3 and fields such as Acad2000Handle, StateIndex, GroupCode and CurrentLine carry state
' between the stages.
Option Strict Off
Option Explicit On
Partial Friend Class TextLayoutForm
	Inherits System.Windows.Forms.Form
	
	Private Sub WriteDxfHeader()
		If Acad2000Flag = 1 Then
			FileOpen(1, DrivePath & "参照.DXF", OpenMode.Input)
			FileOpen(2, RDIR & WORKFILE & SHNAME & ".dxf", OpenMode.Output)
			Do 
				' Every read takes a code line and then a value line, so each branch must consume
				' whole pairs to stay aligned; CShort throws if a code line is not numeric.
				GroupCode = CShort(LineInput(1))
				CurrentLine = LineInput(1)
				PrintLine(2, GroupCode)
				PrintLine(2, CurrentLine)
				If CurrentLine = "$HANDSEED" Then
					GroupCode = CShort(LineInput(1))
					CurrentLine = LineInput(1)
					PrintLine(2, GroupCode)
					' New seed is template seed + Acad2000Handle + 1, so with seed "2A" (42) and
					' Acad2000Handle 10 this writes "35" (53).
					PrintLine(2, Hex(Acad2000Handle + 1 + Val("&H" & CurrentLine)))
					' Acad2000Handle restarts at the template seed, so entity handles below count
					' up from seed + 1; the seed must fit in a Short.
					Acad2000Handle = CShort(Val("&H" & CurrentLine))
				End If
				' The next two pairs are the X and Y values; both are read and replaced by 0.0.
				If CurrentLine = "$EXTMIN" Or CurrentLine = "$LIMMIN" Then
					GroupCode = CShort(LineInput(1))
					CurrentLine = LineInput(1)
					PrintLine(2, GroupCode)
					PrintLine(2, " 0.0")
					GroupCode = CShort(LineInput(1))
					CurrentLine = LineInput(1)
					PrintLine(2, GroupCode)
					PrintLine(2, " 0.0")
				End If
				' The upper corner becomes drawing width and height times Scale.
				If CurrentLine = "$EXTMAX" Or CurrentLine = "$LIMMAX" Then
					GroupCode = CShort(LineInput(1))
					CurrentLine = LineInput(1)
					PrintLine(2, GroupCode)
					PrintLine(2, XWIDE * Scale)
					GroupCode = CShort(LineInput(1))
					CurrentLine = LineInput(1)
					PrintLine(2, GroupCode)
					PrintLine(2, YWIDE * Scale)
				End If
				If CurrentLine = "$LTSCALE" Or CurrentLine = "$DIMSCALE" Then
					GroupCode = CShort(LineInput(1))
					CurrentLine = LineInput(1)
					PrintLine(2, GroupCode)
					PrintLine(2, 5 * Scale)
				End If
			Loop Until CurrentLine = "ENDTAB"
Dos1: 
			GroupCode = CShort(LineInput(1))
			CurrentLine = LineInput(1)
			PrintLine(2, GroupCode)
			' Only name pairs (code 2) are renamed, to DxfLineStyles entries 2 to 8.
			If GroupCode = 2 And CurrentLine = "HIDDEN" Then CurrentLine = DxfLineStyles(2)
			If GroupCode = 2 And CurrentLine = "DASHDOT" Then CurrentLine = DxfLineStyles(3)
			If GroupCode = 2 And CurrentLine = "DIVIDE" Then CurrentLine = DxfLineStyles(4)
			If GroupCode = 2 And CurrentLine = "DOT" Then CurrentLine = DxfLineStyles(5)
			If GroupCode = 2 And CurrentLine = "HIDEN2" Then CurrentLine = DxfLineStyles(6)
			If GroupCode = 2 And CurrentLine = "DASHDOT2" Then CurrentLine = DxfLineStyles(7)
			If GroupCode = 2 And CurrentLine = "DIVIDE2" Then CurrentLine = DxfLineStyles(8)
			PrintLine(2, CurrentLine)
			' Copying continues until the 0/LAYER pair that opens the first layer record.
			If GroupCode <> 0 Or CurrentLine <> "LAYER" Then GoTo Dos1
			StateIndex = 0
Dos2: 
			GroupCode = CShort(LineInput(1))
			CurrentLine = LineInput(1)
			PrintLine(2, GroupCode)
			' Named layers other than "0" are renamed in order through LAYX; with LayerCount 3,
			' the fourth keeps its template name.
			If GroupCode = 2 And CurrentLine <> "0" Then
				StateIndex = StateIndex + 1
				If StateIndex <= LayerCount Then CurrentLine = LayerNames(LAYX(StateIndex))
			End If
			PrintLine(2, CurrentLine)
			If GroupCode <> 0 Or CurrentLine <> "STYLE" Then GoTo Dos2
Dos3: 
			GroupCode = CShort(LineInput(1))
			CurrentLine = LineInput(1)
			' The final character gives the style index, so "TEXTSTYLE2" gives 2.
			If Strings.Left(CurrentLine, 9) = "TEXTSTYLE" Then
				StateIndex = Val(Strings.Right(CurrentLine, 1))
				' Indices above DXFONN keep their names; for 1 and 2, a filled AUTOFON slot (1 or
				' 4) replaces the name.
				If StateIndex > DXFONN Then
				Else
					If StateIndex < 3 Then
						If AUTOFON(StateIndex * 3 - 2) > "" Then CurrentLine = AUTOFON(StateIndex * 3 - 2)
					End If
				End If
				PrintLine(2, GroupCode)
				PrintLine(2, CurrentLine)
				Do 
Text1_2: 
					GroupCode = CShort(LineInput(1))
					CurrentLine = LineInput(1)
					If GroupCode = 3 Then
						' The font file becomes DXFON(index), four Japanese names map to .ttf
						' files, and an AUTOFON override (slot 2 or 5) wins.
						CurrentLine = DXFON(StateIndex)
						If CurrentLine = "ＭＳ ゴシック" Then CurrentLine = "MS Gothic.ttf"
						If CurrentLine = "@ＭＳ ゴシック" Then CurrentLine = "@MS Gothic.ttf"
						If CurrentLine = "ＭＳ 明朝" Then CurrentLine = "MS Mincho.ttf"
						If CurrentLine = "@ＭＳ 明朝" Then CurrentLine = "@MS Mincho.ttf"
						If StateIndex < 3 Then
							If AUTOFON(StateIndex * 3 - 2) > "" Then CurrentLine = AUTOFON(StateIndex * 3 - 1)
						End If
						CurrentChar = CurrentLine
					Else
						If StateIndex < 3 Then
							' With an override, pairs with code 1000 or above are skipped, not
							' written.
							If AUTOFON(StateIndex * 3 - 2) > "" And GroupCode > 999 Then GoTo Text1_2
						End If
						If GroupCode = 1000 Then
							' Code 1000 gets the font without extension, "abc.ttf" giving "abc".
							If InStr(CurrentChar, ".") > 0 Then CurrentLine = Strings.Left(CurrentChar, InStr(CurrentChar, ".") - 1)
						Else
							If GroupCode = 4 Then
								If StateIndex < 3 Then
									If AUTOFON(StateIndex * 3 - 2) > "" Then CurrentLine = AUTOFON(StateIndex * 3)
								End If
							Else
								If GroupCode = 70 Then
									CurrentLine = " 0"
									If StateIndex = 2 Then
										If AUTOFON(StateIndex * 3 - 2) > "" Then CurrentLine = " 4"
									End If
								End If
							End If
						End If
					End If
					PrintLine(2, GroupCode)
					PrintLine(2, CurrentLine)
				Loop Until GroupCode = 0
				GoTo Dos3
			End If
			PrintLine(2, GroupCode)
			PrintLine(2, CurrentLine)
			If CurrentLine <> "ENTITIES" Then GoTo Dos3
Dos4: 
			GroupCode = CShort(LineInput(1))
			CurrentLine = LineInput(1)
			' The template's own entity pairs are read and discarded.
			If CurrentLine <> "ENDSEC" Then GoTo Dos4
			FileOpen(3, RDIR & DxfTempPath, OpenMode.Input)
			Do While Not EOF(3)
				GroupCode = CShort(LineInput(3))
				CurrentLine = LineInput(3)
				PrintLine(2, GroupCode)
				' Each code 5 handle is renumbered consecutively after Acad2000Handle.
				If GroupCode = 5 Then
					Acad2000Handle = Acad2000Handle + 1
					CurrentLine = Hex(Acad2000Handle)
				End If
				PrintLine(2, CurrentLine)
			Loop
			FileClose(3)
			' Written here because the template's ENDSEC was consumed above.
			PrintLine(2, 0)
			PrintLine(2, "ENDSEC")
			Do While Not EOF(1)
				GroupCode = CShort(LineInput(1))
				CurrentLine = LineInput(1)
				PrintLine(2, GroupCode)
				PrintLine(2, CurrentLine)
			Loop
		Else
			CurrentLine = DXFON(6)
			CharAdvance = DXFONT(3)
			WriteR12Header(RDIR, WORKFILE, SHNAME, Scale, XWIDE, YWIDE)
			For CurrentIndex = 1 To 8
				WriteLinetypeTable(CurrentIndex, DxfLineStyles(CurrentIndex), DxfLineNames(CurrentIndex))
			Next 
			PrintLine(2, 0)
			PrintLine(2, "ENDTAB")
			
			'-----レイヤーテーブル-----2
			
			PrintLine(2, 0)
			PrintLine(2, "TABLE")
			PrintLine(2, 2)
			PrintLine(2, "LAYER")
			PrintLine(2, 70)
			' The table's entry count is always 10, whatever LayerCount is.
			PrintLine(2, 10)
			
			For CurrentIndex = 1 To LayerCount
				WriteLayerTable(LayerNames(LAYX(CurrentIndex)))
			Next 
			PrintLine(2, 0)
			PrintLine(2, "ENDTAB")
			
			
			
			'-----文字フォントテーブル-----3
			
			PrintLine(2, 0)
			PrintLine(2, "TABLE")
			PrintLine(2, 2)
			PrintLine(2, "STYLE")
			If AUTOFON(1) = "" Then
			Else
				PrintLine(2, 70)
				PrintLine(2, 2)
				' Two styles from AUTOFON triples 1–3 and 4–6, first argument 0 then 4.
				For CurrentIndex = 0 To 1
					WriteTextStyle(CurrentIndex * 4, AUTOFON(CurrentIndex * 3 + 1), AUTOFON(CurrentIndex * 3 + 2), AUTOFON(CurrentIndex * 3 + 3))
				Next 
				DXCOPY(RDIR, DxfTempPath)
				Exit Sub
			End If
			PrintLine(2, 70)
			PrintLine(2, DXFONN + 2 - 2)
			For CurrentIndex = 1 To DXFONN
				' Style names are TEXTSTY plus the index, so index 3 gives TEXTSTY & "3".
				WriteTextStyle(DXFONT(CurrentIndex) * 4, TEXTSTY & Format(CurrentIndex, "#"), DXFON(CurrentIndex), "")
			Next 
			DXCOPY(RDIR, DxfTempPath)
		End If
	End Sub
End Class
