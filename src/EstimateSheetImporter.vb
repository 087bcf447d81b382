' Converts the "ESTIMA" worksheet of a C1XLBook into PdfStreamHead records for a cost breakdown
' table. It uses the same name getters, eDaika1 record and sheet-name dispatch as
' BreakdownSheetImporter. XlsToMdbUtiwake first rewrites every cell containing "_x000D_", then
' finds the header row and reads rows until a "直接工事費" cell appears in column 0. A row's level
' depends on which of columns 1 to 4 hold text; column 5 cancels the row, and column 6 makes it an
' item line split into name and specification. Records go through Database.AddNew, AddData and
' AddUpdate, with progress reported between lMsgStart and lMsgEnd, and any error that is left is
' shown through ShowError and cleared.
Option Strict Off
Option Explicit On

Imports C1.C1Excel
Public Class EstimateSheetImporter
	
	' 2016/09/07 ----->
	' C1 excelに移行
	' 2016/09/07 <-----
	
	Public Sub GetFileNames(ByRef sFileNames() As String)
		On Error Resume Next
		
		' The caller's array becomes one empty entry.
		ReDim sFileNames(0)
		sFileNames(0) = ""
		
	End Sub
	
	Public Sub GetSheetNames(ByRef sSheetNames() As String)
		On Error Resume Next
		
		ReDim sSheetNames(0)
		sSheetNames(0) = "ESTIMA"
		
	End Sub
	
	Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
		On Error Resume Next
		
		' The caller must supply an array of at least 2 by 7. Only the name at (0, 4) differs from
		' the breakdown importer.
		sDocumentNames(0, 4) = "工事費内訳表"
		sDocumentNames(0, 6) = "代価表"
		sDocumentNames(1, 6) = "第,号代価表"
		
	End Sub
	
	Public Function XlsToMdbInitType() As Integer
		On Error Resume Next
		
		
		' This writes the same -1-numbered eDaika1 record as the breakdown importer.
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
		
		' Other sheet names write nothing and return 0.
		If sSheetName = "ESTIMA" Then
			
			Call gclsXls.ProgressSub("工事費内訳表を読込中...", "3/4", 10)
			XlsToMdb = XlsToMdbUtiwake(xlsBook, "工事費内訳表を読込中...", "3/4", 10, 90)
		End If
		
		If Err.Number <> 0 Then
			ShowError()
		End If
		
		' This clears whatever ShowError left, so no error stays pending.
		If Err.Number <> 0 Then
			Call Err.Clear()
		End If
	End Function
	
	'↓ 下記 functionxls_to_mdb_utiwake で処理してください
	Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
		On Error Resume Next
		
		Dim iCol As genumCol
		Dim lItemCount As Integer
		Dim lSheetRow As Integer
		Dim lRecCnt As Integer
		Dim lPage As Integer
		Dim lLine As Integer
		
		Dim lLevel As Integer
		
		Dim sRec(40) As String
		
		Call gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)
		
		With xlsBook.Sheets("ESTIMA")
			
			' 2014/03/04 ----->
			Dim myTextdata As String
			Dim lRow As Integer
			Dim lCol As Integer
			' Every cell of the loaded book is scanned, and the literal "_x000D_", the Office Open
			' XML escape for a carriage return, is replaced by a space before any value is parsed.
			For lRow = 0 To .Rows.Count - 1
				For lCol = 0 To .Columns.Count - 1
					myTextdata = ThatsNull(.Item(lRow, lCol).Text)
					If myTextdata.IndexOf("_x000D_") > -1 Then
						.Item(lRow, lCol).Value = Replace(myTextdata, "_x000D_", " ")
					End If
				Next
			Next
			' 2014/03/04 <-----
			
			lRecCnt = .Rows.Count
			' lPage never changes after this, so every record lands on page 1.
			lPage = 1
			lLine = 1
			' If the header in column 0 is missing, the search stops at lRecCnt - 1, and only the
			' last row is read below.
			lSheetRow = 0
			
			' "費目、工種、施工名称など" を探す
			Do While (lSheetRow < lRecCnt - 1)
				If .Item(lSheetRow, 0).Text = "費目・工種・施工名称など" Then
					lSheetRow = lSheetRow + 1
					Exit Do
				End If
				lSheetRow = lSheetRow + 1
			Loop
			
			' 工事種類の取得
			Do While (lSheetRow < lRecCnt)
				' Reading ends at the "直接工事費" row or after the last row.
				If .Item(lSheetRow, 0).Text = "直接工事費" Then
					Exit Do
				End If
				
				' Resets all slots, so no field leaks from the previous row.
				Call Array.Clear(sRec, 0, sRec.Length)
				
				' 下記は品名へ名称をコピーするため不要
				sRec(18) = "0" : sRec(19) = "0"
				sRec(27) = "0"
				sRec(28) = "0" : sRec(29) = "0" : sRec(30) = "0" : sRec(31) = "0"
				sRec(32) = "0" : sRec(33) = "0" : sRec(34) = "0"
				
				' 階層の判定
				lLevel = -1
				' The rightmost filled column among 1 to 4 sets the level, and its text lands in
				' fields 20 to 23. For example, text in columns 1 and 3 gives level 2.
				For iCol = 1 To 4
					sRec(20 + (iCol - 1)) = ThatsNull(.Item(lSheetRow, iCol).Text)
					If Len(sRec(20 + (iCol - 1))) > 0 Then
						lLevel = iCol - 1
					End If
				Next 
				
				' Text in column 5 drops the row, unless column 6 also has text, which sets level
				' 4 below.
				If Len(ThatsNull(.Item(lSheetRow, 5).Text)) > 0 Then
					lLevel = -1
				End If
				
				' 名称＆数量設計書番号の取得
				Dim sHinmei As String
				Dim sHinmei1 As String
				Dim sHinmei2 As String
				sHinmei = ThatsNull(.Item(lSheetRow, 6).Text)
				sHinmei1 = ""
				sHinmei2 = ""
				If Len(sHinmei) > 0 Then
					lLevel = 4
					' vbCr becomes vbLf first, so a CRLF turns into two LFs and the vbCrLf pass
					' finds nothing. "Size", CRLF, "M" becomes "Size" and LF plus "M", and the
					' leftover LF turns into a space that Trim removes on write. A cell that
					' starts with a break has lepos 0 and stays whole in field 24.
					sHinmei = Replace(Replace(sHinmei, vbCr, vbLf), vbCrLf, vbLf)
					Dim lepos As Integer
					lepos = sHinmei.IndexOf(vbLf)
					If lepos > 0 Then
						sHinmei1 = sHinmei.Substring(0, lepos)
						sHinmei2 = sHinmei.Substring(lepos + 1, sHinmei.Length - (lepos + 1))
						sHinmei2 = Replace(sHinmei2, vbLf, " ")
					Else
						sHinmei1 = sHinmei
						sHinmei2 = ""
					End If
					sRec(24) = sHinmei1
					sRec(25) = sHinmei2
				End If
				
				' 直工以降の名称をすべて品名へコピーする
				If lLevel < 4 AndAlso Len(sRec(25)) > 0 Then
					sRec(20 + lLevel) = sRec(20 + lLevel) & " " & Replace(sRec(25), vbCrLf, " ")
					sRec(25) = ""
				End If
				
				' 数量＆価格の取得
				If lLevel < 4 Then
					sRec(26) = "式"
					sRec(27) = "1"
				Else
					' The unit comes from column 8. A blank unit becomes a full-width space, which
					' reaches the record because the unit column is written untrimmed.
					sRec(26) = DeleteDoubleSpace(.Item(lSheetRow, 8).Text)
					If Len(sRec(26)) = 0 Then
						sRec(26) = "　"
					End If
					' The quantity comes from column 7, and anything IsNumeric rejects becomes
					' "0".
					sRec(27) = GetNumericString(.Item(lSheetRow, 7).Text)
					If Not IsNumeric(sRec(27)) Then
						sRec(27) = "0"
					End If
					' lItemCount counts only level 4 rows, so item lines are numbered 1, 2, 3 in
					' field 33 straight across headings.
					lItemCount = lItemCount + 1
					sRec(33) = CStr(lItemCount)
					sRec(34) = "6"
				End If
				
				' Rows left at level -1 write no record.
				If lLevel >= 0 AndAlso lLevel <= 4 Then
					Call Database.AddNew("PdfStreamHead")
					Call Database.AddData("ReportId", genumReport.eUtiwake)
					Call Database.AddData("ReportNo", 1)
					Call Database.AddData("LineNo", lLine)
					Call Database.AddData("PageNo", lPage)
					For iCol = genumCol.eMusi To genumCol.eLast
						If iCol <> genumCol.eUnit Then
							Call Database.AddData(gsColName(iCol), DeleteDoubleSpace(Trim(sRec(iCol))))
						Else
							Call Database.AddData(gsColName(iCol), sRec(iCol))
						End If
					Next 
					Call Database.AddUpdate()
				End If
				
				' Unlike lItemCount, lLine advances for every row read, skipped ones included, so
				' LineNo can have gaps.
				lLine = lLine + 1
				lSheetRow = lSheetRow + 1
				If (lSheetRow + 1) Mod 40 = 0 Then
					' Runs when lSheetRow is 39, 79 and so on. With 400 rows, lSheetRow 39 gives
					' Int(39 / 400 * 80) + 10 = 17.
					Call gclsXls.ProgressSub(sMsg1, sMsg2, Int(lSheetRow / lRecCnt * (lMsgEnd - lMsgStart)) + lMsgStart)
				End If
			Loop 
		End With
		
		' Returns the pending error number, or 0 when no step failed.
		XlsToMdbUtiwake = Err.Number
		
		If Err.Number <> 0 Then
			Call ShowError()
		End If
		
		If Err.Number <> 0 Then
			Call Err.Clear()
		End If
		
	End Function
End Class
