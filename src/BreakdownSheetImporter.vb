' Converts the "内訳書" worksheet of a C1XLBook into PdfStreamHead records, one for each heading or
' item line of a breakdown table. The name getters hand back fixed names. XlsToMdbInitType writes
' a single eDaika1 record, and XlsToMdb passes a matching sheet to XlsToMdbUtiwake. That worker
' finds the header row and assigns each later row a level from 0 to 4 by its leading full-width
' spaces and marker. It then fills the genumCol-indexed array sRec and writes it through
' Database.AddNew, AddData and AddUpdate, in that order. Under On Error Resume Next a failing
' statement is skipped, and the two conversion methods report any pending error through ShowError
' and then clear it.
Option Strict Off
Option Explicit On
Imports C1.C1Excel
Public Class BreakdownSheetImporter
	
	' 2016/09/07 ----->
	' C1 excelに移行
	' 2016/09/07 <-----
	
	Public Sub GetFileNames(ByRef sFileNames() As String)
		On Error Resume Next
		
		' The caller's array is replaced by a one-element array holding an empty string.
		ReDim sFileNames(0)
		sFileNames(0) = ""
		
	End Sub
	
	Public Sub GetSheetNames(ByRef sSheetNames() As String)
		On Error Resume Next
		
		' The single entry is the only sheet name that XlsToMdb acts on.
		ReDim sSheetNames(0)
		sSheetNames(0) = "内訳書"
		
	End Sub
	
	Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
		On Error Resume Next
		
		' No ReDim here, so the caller must pass an array of at least 2 by 7. Otherwise On Error
		' Resume Next skips the out-of-range assignments and the array keeps its old contents.
		sDocumentNames(0, 4) = "内訳表"
		sDocumentNames(0, 6) = "代価表"
		sDocumentNames(1, 6) = "第,号代価表"
		
	End Sub
	
	Public Function XlsToMdbInitType() As Integer
		On Error Resume Next
		
		
		' ReportNo, LineNo and PageNo are all -1, and hName carries the same "第,号代価表" pattern that
		' GetDocumentNames returns.
		With Database
			.AddNew("PdfStreamHead")
			.AddData("ReportId", genumReport.eDaika1)
			.AddData("ReportNo", -1)
			.AddData("LineNo", -1)
			.AddData("PageNo", -1)
			.AddData("Level3", "UserCodeFormat")
			.AddData("hName", "第,号代価表")
			.AddUpdate()
		End With
		
	End Function
	
	Public Function XlsToMdb(ByRef xlsBook As C1XLBook, ByRef sSheetName As String) As Integer
		On Error Resume Next
		
		' Any other sheet name writes nothing and returns 0.
		If sSheetName = "内訳書" Then
			
			Call gclsXls.ProgressSub("内訳表を読込中...", "3/4", 10)
			XlsToMdb = XlsToMdbUtiwake(xlsBook, "内訳表を読込中...", "3/4", 10, 90)
		End If
		
		' ShowError runs first, and the second check then clears the error if it is still set, so
		' the caller is left with no pending Err.
		If Err.Number <> 0 Then
			ShowError()
		End If
		
		If Err.Number <> 0 Then
			Call Err.Clear()
		End If
	End Function
	
	'↓ 下記 function xls_to_mdb_utiwake で処理してください
	Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
		On Error Resume Next
		
		' Set once a "【" row follows the indirect-cost line. The next record written gets "1" in
		' field 19, and the flag is reset.
		Dim bKansei As Boolean
		
		Dim iCol As genumCol
		Dim lItemCount As Integer
		Dim lSheetRow As Integer
		Dim lRecCnt As Integer
		Dim lPage As Integer
		Dim lLine As Integer
		
		Dim lLevel As Integer
		
		' Slots 0 to 40 are addressed by genumCol values when the record is written.
		Dim sRec(40) As String
		Dim sHinmei As String
		
		Call gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)
		
		With xlsBook.Sheets("内訳書")
			lRecCnt = .Rows.Count
			lPage = 1
			lLine = 1
			' The header search leaves lSheetRow on the row after the header cell. If no header is
			' found it stops at lRecCnt - 1, and the row loop below does not run.
			lSheetRow = 0
			
			' "工事区分、工種、種別" を探す
			Do While (lSheetRow < lRecCnt - 1)
				If .Item(lSheetRow, 1).Text = "工事区分・工種・種別" Then
					lSheetRow = lSheetRow + 1
					Exit Do
				End If
				lSheetRow = lSheetRow + 1
			Loop 
			
			' 工事種類の取得
			Do While (lSheetRow < lRecCnt - 1)
				
				' Every slot is reset to Nothing so values from the previous row cannot carry
				' over. The defaults below then put "0" into the numeric fields.
				Call Array.Clear(sRec, 0, sRec.Length)
				
				' 下記は品名へ名称をコピーするため不要
				sRec(18) = "0" : sRec(19) = "0"
				sRec(27) = "0"
				sRec(28) = "0" : sRec(29) = "0" : sRec(30) = "0" : sRec(31) = "0"
				sRec(32) = "0" : sRec(33) = "0" : sRec(34) = "0"
				
				' Line breaks are removed before the prefix tests, so a cell wrapped over two
				' lines is matched and stored as one string.
				sHinmei = Replace(Replace(ThatsNull(.Item(lSheetRow, 1).Text), vbLf, ""), vbCr, "")
				
				' 工事名称をみつけた時点で処理を終了する
				If InStr(.Item(lSheetRow, 1).Text, "・・・間接工事費") > 0 Then
					' After the indirect-cost row, rows are skipped until one starts with "【",
					' which opens a new page. That row matches no level prefix below, so it writes
					' nothing, and bKansei tags the next record that is written.
					For lSheetRow = lSheetRow + 1 To lRecCnt - 1
						sHinmei = ThatsNull(.Item(lSheetRow, 1).Text)
						If Len(sHinmei) > 0 Then
							If Left(sHinmei, 1) = "【" Then
								lPage = lPage + 1
								bKansei = True
								Exit For
							End If
						End If
					Next 
					' Without a "【" row, the For ends with lSheetRow equal to lRecCnt and parsing
					' stops.
					If lSheetRow > lRecCnt - 1 Then
						Exit Do
					End If
				End If
				
				' Eight full-width spaces mark an item line (level 4). Then ③, ② and ① after six,
				' five and four spaces give levels 3 to 1, and "・・・・直接" gives level 0. The trimmed
				' text goes into field 20 plus the level, and any other row gets -1 and is
				' skipped.
				If Left(sHinmei, Len("　　　　　　　　")) = "　　　　　　　　" Then
					sRec(24) = Trim(sHinmei)
					lLevel = 4
				ElseIf Left(sHinmei, Len("　　　　　　③")) = "　　　　　　③" Then 
					sRec(23) = Trim(sHinmei)
					lLevel = 3
				ElseIf Left(sHinmei, Len("　　　　　②")) = "　　　　　②" Then 
					sRec(22) = Trim(sHinmei)
					lLevel = 2
				ElseIf Left(sHinmei, Len("　　　　①")) = "　　　　①" Then 
					sRec(21) = Trim(sHinmei)
					lLevel = 1
				ElseIf Left(sHinmei, Len("・・・・直接")) = "・・・・直接" Then 
					sRec(20) = Trim(sHinmei)
					lLevel = 0
				Else
					lLevel = -1
				End If
				
				If lLevel >= 0 Then
					' Levels 0 to 3 are headings, written as a lump sum with unit "式" and quantity
					' "1". Level 4 takes its spec from column 2, unit from column 4 and quantity
					' from column 3, then gets a running item number in field 33 and "6" in field
					' 34.
					If lLevel < 4 Then
						sRec(26) = "式"
						sRec(27) = "1"
					Else
						sRec(25) = Replace(Replace(ThatsNull(.Item(lSheetRow, 2).Text), vbLf, ""), vbCr, "")
						sRec(26) = ThatsNull(.Item(lSheetRow, 4).Text)
						sRec(27) = ThatsNullNum(.Item(lSheetRow, 3).Text)
						lItemCount = lItemCount + 1
						sRec(33) = CStr(lItemCount)
						sRec(34) = "6"
					End If
					
					If lLevel >= 0 And lLevel <= 4 Then
						If bKansei Then
							sRec(19) = "1"
							bKansei = False
						End If
						Call Database.AddNew("PdfStreamHead")
						Call Database.AddData("ReportId", genumReport.eUtiwake)
						Call Database.AddData("ReportNo", 1)
						Call Database.AddData("LineNo", lLine)
						Call Database.AddData("PageNo", lPage)
						' Every column from eMusi to eLast is trimmed and has double spaces
						' collapsed, except the unit, which is written exactly as built.
						For iCol = genumCol.eMusi To genumCol.eLast
							If iCol <> genumCol.eUnit Then
								Call Database.AddData(gsColName(iCol), DeleteDoubleSpace(Trim(sRec(iCol))))
							Else
								Call Database.AddData(gsColName(iCol), sRec(iCol))
							End If
						Next 
						Call Database.AddUpdate()
					End If
					
					' LineNo advances only for written rows and is never reset on a new page, so
					' numbering runs across the whole sheet.
					lLine = lLine + 1
				End If
				
				lSheetRow = lSheetRow + 1
				' Runs every 10 rows. With 200 rows, lSheetRow 9 gives Int(9 / 200 * 80) + 10 = 13.
				If (lSheetRow + 1) Mod 10 = 0 Then
					Call gclsXls.ProgressSub(sMsg1, sMsg2, Int(lSheetRow / lRecCnt * (lMsgEnd - lMsgStart)) + lMsgStart)
				End If
			Loop 
		End With
		
		' The result is the error number pending at this point, and 0 when no step failed.
		XlsToMdbUtiwake = Err.Number
		
		If Err.Number <> 0 Then
			Call ShowError()
		End If
		
		If Err.Number <> 0 Then
			Call Err.Clear()
		End If
		
	End Function
End Class
