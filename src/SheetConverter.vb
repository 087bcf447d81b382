' Reads the sheets of an estimate workbook into PdfStreamHead records through the shared Database
' helper, with one call of XlsToMdb per sheet. XlsToMdbInitType first writes a ReportNo -1 row for
' each of the eDaika1 and eDaika2 report ids, and XlsToMdbDaika later reads the highest ReportNo
' for eDaika2 from those rows. XlsToMdb picks one of three readers by sheet name. Each reader
' walks its sheet in fixed-size pages, refills a 41-slot string array for every row pair, and
' writes it field by field, using each genumCol value as both the slot index and the key into
' gsColName. Progress goes to gclsXls.ProgressSub as a share of 0 to 100, based on how many sheets
' this instance has already converted.
Option Strict Off
Option Explicit On

Imports C1.C1Excel

Public Class SheetConverter
	
	''' <summary>
	''' Counts the sheets this instance has already passed through XlsToMdb. Only the constructor
	''' sets it to 0, so the progress ranges assume one instance per workbook, with XlsToMdb called
	''' once per sheet in sheet order.
	''' </summary>
	Private mlCalcSheetCount As Integer
	
	''' <summary>
	''' Replaces the caller's array with a single empty-string entry. The parameter is ByRef, so the
	''' caller sees the new array.
	''' </summary>
	Public Sub GetFileNames(ByRef sFileNames() As String)
		On Error Resume Next
		
        ReDim sFileNames(0)
		sFileNames(0) = ""
		
	End Sub
	
	''' <summary>
	''' Same shape as GetFileNames, but the single entry is "*".
	''' </summary>
	Public Sub GetSheetNames(ByRef sSheetNames() As String)
		On Error Resume Next
		
        ReDim sSheetNames(0)
		sSheetNames(0) = "*"
		
	End Sub
	
	''' <summary>
	''' Writes into fixed slots of an array the caller has already sized; it needs room for index
	''' (1, 7). Errors are resumed, so a smaller array just leaves the out-of-range names unwritten.
	''' The indexes 6 and 7 match the kind values the readers store in slot 34, and the row-1 "第,号"
	''' forms are the same hName values XlsToMdbInitType writes.
	''' </summary>
	Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
		On Error Resume Next
		
		sDocumentNames(0, 4) = "経費計算書"
		sDocumentNames(0, 6) = "内訳書"
		sDocumentNames(1, 6) = "第,号内訳書"
		sDocumentNames(0, 7) = "代価表"
		sDocumentNames(1, 7) = "第,号代価表"
		
	End Sub
	
	''' <summary>
	''' Writes one placeholder header per detail report id, with ReportNo, LineNo and PageNo all set
	''' to -1 and the numbering format in hName. Before any 代価表 sheet is loaded, the eDaika2 row
	''' makes MAX(ReportNo) -1, which XlsToMdbDaika maps to 0. The function result is never
	''' assigned, so it returns 0.
	''' </summary>
	Public Function XlsToMdbInitType() As Integer
		On Error Resume Next
		
		'ヘッダーデータの登録
		Database.AddNew("PdfStreamHead")
		' eDaika1 is the id that XlsToMdbUtiwake writes its 内訳書 rows under, so this row carries
		' that sheet's "第,号内訳書" format.
		Database.AddData("ReportId", genumReport.eDaika1)
		Database.AddData("ReportNo", -1)
		Database.AddData("LineNo", -1)
		Database.AddData("PageNo", -1)
		Database.AddData("Level3", "UserCodeFormat")
		Database.AddData("hName", "第,号内訳書")
		Database.AddUpdate()
		
		Database.AddNew("PdfStreamHead")
		' eDaika2 pairs with the records XlsToMdbDaika writes.
		Database.AddData("ReportId", genumReport.eDaika2)
		Database.AddData("ReportNo", -1)
		Database.AddData("LineNo", -1)
		Database.AddData("PageNo", -1)
		Database.AddData("Level3", "UserCodeFormat")
		Database.AddData("hName", "第,号代価表")
		Database.AddUpdate()
		
	End Function
	
    ''' <summary>
    ''' Converts one named sheet and returns the reader's result, which is the last error number
    ''' seen inside that reader, or 0.
    ''' </summary>
    Public Function XlsToMdb(ByRef xlsBook As C1XLBook, ByRef sSheetName As String) As Integer
        On Error Resume Next

        Dim lMsgEnd As Integer
        Dim lRet As Integer
        Dim lMsgStart As Integer

        ' Both replacements run on the target sheet before any reader walks its cells.
        ReplaceNotReadUnicode(xlsBook.Sheets(sSheetName), 13221, "m3")
        ReplaceNotReadUnicode(xlsBook.Sheets(sSheetName), 8467, "L")

        ' Each sheet gets an equal integer share of 0 to 100. With 3 sheets, Int(100 / 3) is 33,
        ' so the second call (count 1) runs from 33 to 66.
        lMsgStart = Int(100 / xlsBook.Sheets.Count) * mlCalcSheetCount

        ' The last sheet ends at 100 instead of at its share, which absorbs the remainder Int
        ' drops. With 3 sheets, the third call runs from 66 to 100 rather than 66 to 99.
        If mlCalcSheetCount + 1 = xlsBook.Sheets.Count Then
            lMsgEnd = 100
        Else
            lMsgEnd = Int(100 / xlsBook.Sheets.Count) * (mlCalcSheetCount + 1)
        End If

        mlCalcSheetCount = mlCalcSheetCount + 1

        ' Only these two exact names go to dedicated readers. Every other sheet is handed to
        ' XlsToMdbDaika, which checks its own marker cell and skips sheets that lack it.
        If sSheetName = "経費計算" Then
            lRet = Me.XlsToMdbKeihi(xlsBook, "経費計算書を読込中...", "3/4", lMsgStart, lMsgEnd)
        ElseIf sSheetName = "内訳書" Then
            lRet = Me.XlsToMdbUtiwake(xlsBook, "内訳書を読込中...", "3/4", lMsgStart, lMsgEnd)
        Else
            lRet = Me.XlsToMdbDaika(xlsBook, sSheetName, "代価表を読込中...", "3/4", lMsgStart, lMsgEnd)
        End If

        XlsToMdb = lRet

        ' The readers clear their own errors, so this check catches errors raised in this method
        ' itself, such as from the replacement calls.
        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()

    End Function
	
    ''' <summary>
    ''' Reads the 経費計算 sheet as two-row items and writes each kept item under eUtiwake with ReportNo
    ''' 1. No parent header record is written. The sheet name is fixed inside the method rather than
    ''' taken from XlsToMdb.
    ''' </summary>
    Private Function XlsToMdbKeihi(ByRef xlsBook As C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim lRowCount As Integer

        Dim lRet As Integer
        Dim lPageNo As Integer
        Dim lLineNo As Integer

        Dim sCode As String
        Dim lRow As Integer
        Dim lCol As genumCol
        Dim sData() As String
        Dim xlsSheet As C1.C1Excel.XLSheet

        ReDim sData(40)
        '進捗状況の表示
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets("経費計算")

        With xlsSheet
            lRowCount = .Rows.Count
            lLineNo = 1
            lPageNo = 1
            ' Data starts at zero-based row 3. Each item spans rows lRow and lRow + 1, and most
            ' values come from the second row.
            lRow = 3
            While (lRow < lRowCount)

                ' Reading stops at the first pair whose column-2 text contains "共通仮設費" once both
                ' rows are joined and spaces removed. That pair and any rows after it are not
                ' written.
                If InStr(Replace(.Item(lRow, 2).Text + .Item(lRow + 1, 2).Text, " ", ""), "共通仮設費") > 0 Then Exit While

                ' Clearing and re-seeding every slot per item keeps the previous item's values out
                ' of this record. The slots set to "0" get a numeric default instead of Nothing.
                Array.Clear(sData, 0, sData.Length)

                sData(18) = "0"
                sData(19) = "0"
                sData(27) = "0"
                sData(28) = "0"
                sData(29) = "0"
                sData(30) = "0"
                sData(31) = "0"
                sData(32) = "0"
                sData(33) = "0"
                sData(34) = "0"

                ' Column-1 text goes to slot 21 and column-2 text to slot 24, never both. Only
                ' slot 24 decides the write below, so a pair with text in column 1 is read but not
                ' stored.
                If .Item(lRow, 1).Text + .Item(lRow + 1, 1).Text <> "" Then
                    ' Joining with a space and trimming gives "A B" when both cells have text and
                    ' just "A" when the second cell is empty.
                    sData(21) = Trim(.Item(lRow, 1).Text + " " + .Item(lRow + 1, 1).Text)
                ElseIf .Item(lRow, 2).Text + .Item(lRow + 1, 2).Text <> "" Then
                    sData(24) = Trim(.Item(lRow, 2).Text + " " + .Item(lRow + 1, 2).Text)
                End If
                ' Only this one spaced-out heading is collapsed to its unspaced form here. Other
                ' text keeps its spacing until DeleteDoubleSpace runs at write time.
                Select Case sData(24)
                    Case "直  接  工  事  費"
                        sData(24) = "直接工事費"
                End Select
                sData(25) = Trim(.Item(lRow, 3).Text + " " + .Item(lRow + 1, 3).Text)
                sData(26) = Trim(.Item(lRow + 1, 4).Text)
                sData(27) = ThatsNullNum(.Item(lRow + 1, 6).Text)
                ' Column 15 of the second row is matched against the two Like patterns. Slot 33
                ' gets the number from GetNumInText and slot 34 gets kind 6 or 7. Text matching
                ' neither pattern leaves both slots at "0".
                sCode = Trim(.Item(lRow + 1, 15).Text)
                If sCode Like "第*号内訳書" Then
                    sCode = GetNumInText(sCode)
                    sData(33) = sCode
                    ' Storing an Integer in the String slot relies on Option Strict Off, so the
                    ' value is kept as "6".
                    sData(34) = 6
                ElseIf sCode Like "第*号代価表" Then
                    ' Hyphens are stripped before GetNumInText sees the text. XlsToMdbUtiwake and
                    ' XlsToMdbDaika instead split the code on hyphens and weight each part.
                    sCode = Replace(sCode, "-", "")
                    sCode = GetNumInText(sCode)
                    sData(33) = sCode
                    sData(34) = 7
                End If
                sData(35) = ""


                If sData(24) <> "" Then
                    Database.AddNew("PdfStreamHead")
                    Database.AddData("ReportId", genumReport.eUtiwake)
                    Database.AddData("ReportNo", 1)
                    Database.AddData("LineNo", lLineNo)
                    Database.AddData("PageNo", lPageNo)
                    ' Each genumCol value from eMusi to eLast serves as both the slot index and
                    ' the gsColName key, so sData positions must stay in step with genumCol.
                    For lCol = genumCol.eMusi To genumCol.eLast
                        ' The eUnit slot is written exactly as read, so a cleared eUnit slot goes
                        ' out as Nothing. Every other slot is trimmed and passed through
                        ' DeleteDoubleSpace, and Trim turns a cleared slot into an empty string.
                        If lCol = genumCol.eUnit Then
                            Database.AddData(gsColName(lCol), sData(lCol))
                        Else
                            Database.AddData(gsColName(lCol), DeleteDoubleSpace(Trim(sData(lCol))))
                        End If
                    Next
                    Database.AddUpdate()
                End If

                ' LineNo advances for every pair, written or not, so skipped pairs leave gaps in
                ' the numbering.
                lLineNo = lLineNo + 1
                lRow = lRow + 2
                ' Pages are 32 rows. From row 3 the pairs are 3, 5, …, 29; after 29, lRow is 31,
                ' and (31 + 1) Mod 32 = 0, so the page count rises and lRow jumps to 35, skipping
                ' the rows between pages. The next break is at 63, which jumps to 67.
                If (lRow + 1) Mod 32 = 0 Then
                    lPageNo = lPageNo + 1
                    lRow = lRow + 4
                End If

            End While

        End With
        xlsSheet = Nothing

        ' Err.Number is captured before ShowError and Err.Clear run, so the method returns the
        ' last error raised in it, or 0.
        lRet = Err.Number
        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()
        XlsToMdbKeihi = lRet

    End Function
	
    ''' <summary>
    ''' Reads the 内訳書 sheet in 42-row pages. Each page opens with a 7-row header whose column-3 code
    ''' groups pages. A new code starts a new parent (ReportNo counts up from 1) with a LineNo 0
    ''' record, and the item pairs below it are written under eDaika1 with that ReportNo.
    ''' </summary>
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim lRowCount As Integer
        Dim lRet As Integer
        Dim lCol As genumCol
        Dim lRow As Integer
        Dim lParentRow As Integer

        Dim lLineNo As Integer
        Dim lPageNo As Integer
        Dim sData() As String
        Dim sCode As String
        Dim i As Integer
        Dim lNumInText As Integer

        Dim sSplitStr() As String

        Dim xlsSheet As C1.C1Excel.XLSheet

        ReDim sData(40)
        '進捗状況の表示
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets("内訳書")
        With xlsSheet
            lRowCount = .Rows.Count
            lPageNo = 1
            lLineNo = 1
            lParentRow = 0
            sCode = ""
            lRow = 0
            While (lRow < lRowCount)
                ' A page header starts at every multiple of 42, and the page-end step below always
                ' moves lRow back onto one.
                If lRow Mod 42 = 0 Then
                    '進捗状況の表示
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRowCount * (lMsgEnd - lMsgStart)) + lMsgStart)

                    Array.Clear(sData, 0, sData.Length)

                    sData(18) = "0"
                    sData(19) = "0"
                    sData(27) = "0"
                    sData(28) = "0"
                    sData(29) = "0"
                    sData(30) = "0"
                    sData(31) = "0"
                    sData(32) = "0"
                    sData(33) = "0"
                    ' Header records are always kind 6, stored as "6" through Option Strict Off.
                    sData(34) = 6

                    ' Header cells are stored untrimmed here. Trim and DeleteDoubleSpace are
                    ' applied when the record is written.
                    sData(24) = .Item(lRow + 2, 1).Text
                    sData(26) = .Item(lRow + 4, 19).Text
                    sData(27) = ThatsNullNum(.Item(lRow + 4, 18).Text)
                    sData(33) = ThatsNullNum(.Item(lRow, 3).Text)

                    ' A header whose code equals the previous header's is a continuation page.
                    ' Only PageNo moves, so its items keep the same ReportNo and continue LineNo
                    ' from where the previous page stopped.
                    If sCode = sData(33) Then
                        lPageNo = lPageNo + 1
                    Else
                        lPageNo = lPageNo + 1
                        lParentRow = lParentRow + 1
                        lLineNo = 1

                        Database.AddNew("PdfStreamHead")
                        Database.AddData("ReportId", genumReport.eDaika1)
                        Database.AddData("ReportNo", lParentRow)
                        Database.AddData("LineNo", 0)
                        Database.AddData("PageNo", lPageNo)
                        For lCol = genumCol.eMusi To genumCol.eLast
                            If lCol = genumCol.eUnit Then
                                Database.AddData(gsColName(lCol), sData(lCol))
                            Else
                                Database.AddData(gsColName(lCol), DeleteDoubleSpace(Trim(sData(lCol))))
                            End If
                        Next
                        Database.AddUpdate()

                        sCode = sData(33)
                    End If
                    ' Skips the 7 header rows, so a page's items begin at page offset 7.
                    lRow = lRow + 7
                End If

                Array.Clear(sData, 0, sData.Length)

                sData(18) = "0"
                sData(19) = "0"
                sData(27) = "0"
                sData(28) = "0"
                sData(29) = "0"
                sData(30) = "0"
                sData(31) = "0"
                sData(32) = "0"
                sData(33) = "0"
                sData(34) = "0"


                sData(24) = Trim(.Item(lRow, 3).Text + " " + .Item(lRow + 1, 3).Text)
                sData(25) = Trim(.Item(lRow, 5).Text + " " + .Item(lRow + 1, 5).Text)
                sData(26) = Trim(.Item(lRow + 1, 8).Text)
                sData(27) = ThatsNullNum(.Item(lRow + 1, 10).Text)

                ' Column 21 of the second row names the reference kind and column 19 holds its
                ' code. Without a match, slots 33 and 34 keep their "0" defaults.
                Select Case Trim(.Item(lRow + 1, 21).Text)
                    Case "号内訳書"
                        sData(33) = GetNumInText(.Item(lRow + 1, 19).Text)
                        sData(34) = 6
                    Case "号代価表"
                        ' The code is split on "-" and read from the last part backward. A numeric
                        ' part at distance d from the end adds its value times 100^d, and A, B or
                        ' C adds 10000, 20000 or 30000 wherever it stands. For example, "2-5"
                        ' gives 5 + 2 × 100 = 205, "A-3" gives 3 + 10000 = 10003, and other text
                        ' parts add nothing.
                        sSplitStr = Split(Trim(.Item(lRow + 1, 19).Text), "-")
                        lNumInText = 0
                        For i = UBound(sSplitStr) To 0 Step -1
                            If IsNumeric(sSplitStr(i)) Then
                                ' 100 ^ n yields a Double, and Option Strict Off converts the sum
                                ' back to Integer on assignment.
                                lNumInText = lNumInText + ThatsNullNum(sSplitStr(i)) * (100 ^ Math.Abs(i - UBound(sSplitStr)))
                            Else
                                Select Case sSplitStr(i)
                                    Case "A"
                                        lNumInText = lNumInText + 10000
                                    Case "B"
                                        lNumInText = lNumInText + 20000
                                    Case "C"
                                        lNumInText = lNumInText + 30000
                                End Select
                            End If
                        Next
                        sData(33) = lNumInText
                        sData(34) = 7
                End Select
                ' Column 21 of the first row is kept in slot 35 unchanged except for the trim at
                ' write time.
                sData(35) = .Item(lRow, 21).Text


                ' Pairs whose columns 3 and 5 are both empty are not written.
                If sData(24) + sData(25) <> "" Then
                    Database.AddNew("PdfStreamHead")
                    Database.AddData("ReportId", genumReport.eDaika1)
                    Database.AddData("ReportNo", lParentRow)
                    Database.AddData("LineNo", lLineNo)
                    Database.AddData("PageNo", lPageNo)
                    For lCol = genumCol.eMusi To genumCol.eLast
                        If lCol = genumCol.eUnit Then
                            Database.AddData(gsColName(lCol), sData(lCol))
                        Else
                            Database.AddData(gsColName(lCol), DeleteDoubleSpace(Trim(sData(lCol))))
                        End If
                    Next
                    Database.AddUpdate()
                End If

                lLineNo = lLineNo + 1
                lRow = lRow + 2
                ' Items sit at page offsets 7, 9, …, 39, which is 17 pairs. After 39 the step
                ' reaches offset 41, and one more row puts lRow on the next multiple of 42 for the
                ' header block: 39, then 41, then 42.
                If lRow Mod 42 = 41 Then
                    lPageNo = lPageNo + 1
                    lRow = lRow + 1
                    '進捗状況の表示
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRowCount * (lMsgEnd - lMsgStart)) + lMsgStart)
                End If
            End While
        End With
        xlsSheet = Nothing

        lRet = Err.Number
        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()
        XlsToMdbUtiwake = lRet

    End Function
	
    ''' <summary>
    ''' Reads one 代価表 sheet in 42-row pages, like XlsToMdbUtiwake, but writes under eDaika2 and
    ''' encodes the header code with the hyphen weighting. ReportNo continues from the eDaika2
    ''' records already in PdfStreamHead, so several 代価表 sheets in one book get distinct parent
    ''' numbers.
    ''' </summary>
    Private Function XlsToMdbDaika(ByRef xlsBook As C1XLBook, ByRef sSheetName As String, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim lRowCount As Integer

        Dim lRet As Integer
        Dim lCol As genumCol

        Dim lRow As Integer
        Dim lParentRow As Integer

        Dim lLineNo As Integer
        Dim lPageNo As Integer

        Dim sData() As String
        Dim sCode As String
        Dim i As Integer
        Dim lNumInText As Integer

        Dim sSplitStr() As String
        Dim xlsSheet As C1.C1Excel.XLSheet

        ReDim sData(40)
        '進捗状況の表示
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets(sSheetName)

        With xlsSheet
            ' A sheet without "代価表" in row 0, column 8 is left untouched. The function returns its
            ' default 0 without writing records or showing an error.
            If .Item(0, 8).Text <> "代価表" Then
                Exit Function
            End If

            lRowCount = .Rows.Count
            lPageNo = 1
            lLineNo = 1
            lRow = 0
            sCode = ""

            ' The first new code becomes MAX + 1. With only the XlsToMdbInitType row present, MAX
            ' is -1 and is mapped to 0, so the first parent is 1. If an earlier sheet reached 4,
            ' this sheet starts at 5.
            lParentRow = CInt(Database.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eDaika2))
            If lParentRow = -1 Then lParentRow = 0

            While (lRow < lRowCount)

                ' For the non-negative rows used here, this is the same test as lRow Mod 42 = 0.
                If (lRow + 1) Mod 42 = 1 Then
                    '進捗状況の表示
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRowCount * (lMsgEnd - lMsgStart)) + lMsgStart)

                    Array.Clear(sData, 0, sData.Length)

                    sData(18) = "0"
                    sData(19) = "0"
                    sData(27) = "0"
                    sData(28) = "0"
                    sData(29) = "0"
                    sData(30) = "0"
                    sData(31) = "0"
                    sData(32) = "0"
                    sData(33) = "0"
                    sData(34) = 7

                    ' Unlike the 内訳書 header, the title and column-3 text come from page rows 1 and
                    ' 2, joined with a space.
                    sData(24) = Trim(.Item(lRow + 1, 1).Text + " " + .Item(lRow + 2, 1).Text)
                    sData(25) = Trim(.Item(lRow + 1, 3).Text + " " + .Item(lRow + 2, 3).Text)
                    sData(26) = .Item(lRow + 4, 19).Text
                    sData(27) = ThatsNullNum(.Item(lRow + 4, 18).Text)

                    ' The header code in row 0, column 3 uses the same hyphen weighting as item
                    ' references. For example, "B-1-2" gives 2 + 1 × 100 + 20000 = 20102.
                    sSplitStr = Split(Trim(.Item(lRow, 3).Text), "-")
                    lNumInText = 0
                    For i = UBound(sSplitStr) To 0 Step -1
                        If IsNumeric(sSplitStr(i)) Then
                            lNumInText = lNumInText + ThatsNullNum(sSplitStr(i)) * (100 ^ Math.Abs(i - UBound(sSplitStr)))
                        Else
                            Select Case sSplitStr(i)
                                Case "A"
                                    lNumInText = lNumInText + 10000
                                Case "B"
                                    lNumInText = lNumInText + 20000
                                Case "C"
                                    lNumInText = lNumInText + 30000
                            End Select
                        End If
                    Next
                    sData(33) = lNumInText

                    ' As in XlsToMdbUtiwake, a repeated code continues the current parent, and a
                    ' new code opens the next ReportNo with its own LineNo 0 record.
                    If sCode = sData(33) Then
                        lPageNo = lPageNo + 1
                    Else
                        lPageNo = lPageNo + 1
                        lParentRow = lParentRow + 1
                        lLineNo = 1

                        Database.AddNew("PdfStreamHead")
                        Database.AddData("ReportId", genumReport.eDaika2)
                        Database.AddData("ReportNo", lParentRow)
                        Database.AddData("LineNo", 0)
                        Database.AddData("PageNo", lPageNo)
                        For lCol = genumCol.eMusi To genumCol.eLast
                            If lCol = genumCol.eUnit Then
                                Database.AddData(gsColName(lCol), sData(lCol))
                            Else
                                Database.AddData(gsColName(lCol), DeleteDoubleSpace(Trim(sData(lCol))))
                            End If
                        Next
                        Database.AddUpdate()

                        sCode = sData(33)
                    End If
                    lRow = lRow + 7
                End If

                Array.Clear(sData, 0, sData.Length)

                sData(18) = "0"
                sData(19) = "0"
                sData(27) = "0"
                sData(28) = "0"
                sData(29) = "0"
                sData(30) = "0"
                sData(31) = "0"
                sData(32) = "0"
                sData(33) = "0"
                sData(34) = "0"

                sData(24) = Trim(.Item(lRow, 3).Text + " " + .Item(lRow + 1, 3).Text)
                sData(25) = Trim(.Item(lRow, 5).Text + " " + .Item(lRow + 1, 5).Text)
                sData(26) = Trim(.Item(lRow + 1, 8).Text)
                sData(27) = ThatsNullNum(.Item(lRow + 1, 10).Text)

                Select Case Trim(.Item(lRow + 1, 21).Text)
                    Case "号内訳書"
                        sData(33) = GetNumInText(.Item(lRow + 1, 19).Text)
                        sData(34) = 6
                    Case "号代価表"
                        sSplitStr = Split(Trim(.Item(lRow + 1, 19).Text), "-")
                        lNumInText = 0
                        For i = UBound(sSplitStr) To 0 Step -1
                            If IsNumeric(sSplitStr(i)) Then
                                lNumInText = lNumInText + ThatsNullNum(sSplitStr(i)) * (100 ^ Math.Abs(i - UBound(sSplitStr)))
                            Else
                                Select Case sSplitStr(i)
                                    Case "A"
                                        lNumInText = lNumInText + 10000
                                    Case "B"
                                        lNumInText = lNumInText + 20000
                                    Case "C"
                                        lNumInText = lNumInText + 30000
                                End Select
                            End If
                        Next
                        sData(33) = lNumInText
                        sData(34) = 7
                End Select
                sData(35) = .Item(lRow, 21).Text


                If sData(24) + sData(25) <> "" Then
                    Database.AddNew("PdfStreamHead")
                    Database.AddData("ReportId", genumReport.eDaika2)
                    Database.AddData("ReportNo", lParentRow)
                    Database.AddData("LineNo", lLineNo)
                    Database.AddData("PageNo", lPageNo)
                    For lCol = genumCol.eMusi To genumCol.eLast
                        If lCol = genumCol.eUnit Then
                            Database.AddData(gsColName(lCol), sData(lCol))
                        Else
                            Database.AddData(gsColName(lCol), DeleteDoubleSpace(Trim(sData(lCol))))
                        End If
                    Next
                    Database.AddUpdate()
                End If

                lLineNo = lLineNo + 1
                lRow = lRow + 2

                ' Items sit at page offsets 7, 9, …, 33, which is 14 pairs. After 33 lRow is at
                ' offset 35, where (35 + 1) Mod 42 = 36, and the 7-row jump lands on the next
                ' multiple of 42: 33, then 35, then 42.
                If (lRow + 1) Mod 42 = 36 Then
                    lPageNo = lPageNo + 1
                    lRow = lRow + 7
                    '進捗状況の表示
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRowCount * (lMsgEnd - lMsgStart)) + lMsgStart)
                ElseIf lRow Mod 42 = 0 Then
                    lPageNo = lPageNo + 1
                    lRow = lRow + 1
                    '進捗状況の表示
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRowCount * (lMsgEnd - lMsgStart)) + lMsgStart)
                End If

            End While

        End With
        xlsSheet = Nothing

        lRet = Err.Number
        If Err.Number Then ShowError()
        If Err.Number Then Err.Clear()
        XlsToMdbDaika = lRet

    End Function
	
	''' <summary>
	''' Called only from New, so each instance starts its sheet count at 0.
	''' </summary>
	Private Sub Class_Initialize_Renamed()
		mlCalcSheetCount = 0
    End Sub
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
End Class
