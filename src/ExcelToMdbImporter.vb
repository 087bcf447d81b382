' Reads estimate sheets from a workbook loaded through C1Excel and writes their rows into the
' PdfStreamHead table through the shared Database object. XlsToMdb finds the sheet's index and
' picks one of three readers from substrings of the sheet name. It then calls
' SetMdbStreamHeadUpperStand for six report ids. XlsToMdbUtiwake walks 40-row pages in three-row
' blocks. XlsToMdbMeisai and XlsToMdbDaika walk 42-row pages, writing a LineNo 0 header row
' whenever the page number read from the top changes and then one row per three-row block. Row
' numbers continue from the MAX already stored, and every procedure except GetValNumber runs under
' On Error Resume Next.
Option Strict Off
Option Explicit On

Imports C1.C1Excel

''' <summary>
''' Declares no fields; every member works through Database, gclsXls and helpers not declared in
''' this class, so the only state shared between calls is what sits in PdfStreamHead.
''' </summary>
Public Class ExcelToMdbImporter

    ''' <summary>
    ''' The caller's array is replaced by a single element holding an empty string, and its earlier
    ''' contents are lost.
    ''' </summary>
    Public Sub GetFileNames(ByRef sFileNames() As String)
        '********************************************************************************
        '機能：対象となるExcelファイル名を返す
        '引数：sFileNames() ファイル名配列
        '機能詳細：対象となるExcelファイル名を設定する
        '********************************************************************************
        On Error Resume Next

        ReDim sFileNames(0)
        sFileNames(0) = ""
    End Sub

    ''' <summary>
    ''' The array becomes three elements; only index 0 is set, to "*", and indexes 1 and 2 stay
    ''' Nothing.
    ''' </summary>
    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        '**************************************************************************
        '機能：対象となるシート名を返す
        '引数：ByRef sSheetNames() As String
        '機能詳細：対象となるシート名を設定する
        '**************************************************************************
        On Error Resume Next

        ReDim sSheetNames(2)
        sSheetNames(0) = "*"   'シート名称
    End Sub

    ''' <summary>
    ''' Fills columns 4 to 10 of a caller-sized array: row 0 gets the sheet-name text and row 1 the
    ''' code format that XlsToMdbInitType stores as hName. Column 4 has no row 1 entry, and columns
    ''' 9 and 10 share the row 0 text but differ in row 1. The array needs at least two rows and
    ''' eleven columns; an out-of-range write is skipped by On Error Resume Next.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        '********************************************************************************
        '機能：帳票物件名を返す
        '引数：sDocumentNames() 0:値 1〜n:正式名称
        '********************************************************************************
        On Error Resume Next

        sDocumentNames(0, 4) = "内訳表"
        sDocumentNames(0, 5) = "Ａ代価" : sDocumentNames(1, 5) = "Ａ,号"
        sDocumentNames(0, 6) = "Ｂ代価" : sDocumentNames(1, 6) = "Ｂ,号"
        sDocumentNames(0, 7) = "Ｃ代価" : sDocumentNames(1, 7) = "Ｃ,号"
        sDocumentNames(0, 8) = "特殊単価表" : sDocumentNames(1, 8) = "特,号"
        sDocumentNames(0, 9) = "施工単価表" : sDocumentNames(1, 9) = "単,号"
        sDocumentNames(0, 10) = "施工単価表" : sDocumentNames(1, 10) = "J,号"
    End Sub

    ''' <summary>
    ''' Adds six PdfStreamHead rows, one each for eMeisai and eDaika1 to eDaika5, with ReportNo,
    ''' LineNo and PageNo of -1 and Level3 "UserCodeFormat". Each hName pairs a report id with the
    ''' same leading letter that the readers' Like tests map to that id, for example eDaika1 with
    ''' "Ｂ,号". Each call adds six more rows, since nothing is checked first.
    ''' </summary>
    Public Function XlsToMdbInitType() As Integer
        On Error Resume Next

        '型名称マスタ
        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", genumReport.eMeisai)
        Database.AddData("ReportNo", -1)
        Database.AddData("LineNo", -1)
        Database.AddData("PageNo", -1)
        Database.AddData("Level3", "UserCodeFormat")
        Database.AddData("hName", "Ａ,号")
        Database.AddUpdate()
        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", genumReport.eDaika1)
        Database.AddData("ReportNo", -1)
        Database.AddData("LineNo", -1)
        Database.AddData("PageNo", -1)
        Database.AddData("Level3", "UserCodeFormat")
        Database.AddData("hName", "Ｂ,号")
        Database.AddUpdate()
        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", genumReport.eDaika2)
        Database.AddData("ReportNo", -1)
        Database.AddData("LineNo", -1)
        Database.AddData("PageNo", -1)
        Database.AddData("Level3", "UserCodeFormat")
        Database.AddData("hName", "Ｃ,号")
        Database.AddUpdate()
        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", genumReport.eDaika3)
        Database.AddData("ReportNo", -1)
        Database.AddData("LineNo", -1)
        Database.AddData("PageNo", -1)
        Database.AddData("Level3", "UserCodeFormat")
        Database.AddData("hName", "特,号")
        Database.AddUpdate()
        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", genumReport.eDaika4)
        Database.AddData("ReportNo", -1)
        Database.AddData("LineNo", -1)
        Database.AddData("PageNo", -1)
        Database.AddData("Level3", "UserCodeFormat")
        Database.AddData("hName", "単,号")
        Database.AddUpdate()
        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", genumReport.eDaika5)
        Database.AddData("ReportNo", -1)
        Database.AddData("LineNo", -1)
        Database.AddData("PageNo", -1)
        Database.AddData("Level3", "UserCodeFormat")
        Database.AddData("hName", "J,号")
        Database.AddUpdate()

    End Function

    ''' <summary>
    ''' Returns the chosen reader's Err.Number, or 0 when the name is empty, contains "一覧" or
    ''' matches no branch.
    ''' </summary>
    Public Function XlsToMdb(ByRef xlsBook As C1XLBook, sSheetName As String) As Integer
        '**************************************************************************
        '機能：対象とするフォーマットのシートからデータを取得する
        '引数：xlsBook   [in]  Excelデータブック
        '　　：sSheetName() As String  シート名
        '********************************************************************************
        On Error Resume Next

        Dim lSheetNumber, k As Integer

        If sSheetName.Length = 0 Then Exit Function
        ' A sheet whose name holds "一覧" anywhere is skipped.
        If sSheetName.IndexOf("一覧") > -1 Then Exit Function

        ' Linear search for the sheet's index; if no sheet has that name, the loop ends with
        ' lSheetNumber equal to Sheets.Count, and that value still reaches the progress text and
        ' the reader's PageNo.
        For lSheetNumber = 0 To xlsBook.Sheets.Count - 1
            If xlsBook.Sheets(lSheetNumber).Name = sSheetName Then
                Exit For
            End If
        Next
        ' Progress runs from 10 to 90 across the workbook; with five sheets and index 2 it is 10 +
        ' Int(2 / 4 * 80) = 50.
        gclsXls.ProgressSub(lSheetNumber.ToString & "シート目を読込中...", "", 10 + Int(lSheetNumber / (xlsBook.Sheets.Count - 1) * 80))

        '各シート毎の処理
        If sSheetName.IndexOf("本工事費内訳書") > -1 Then
            ' Branches are tested top to bottom and only the first matching substring is read.
            ' Both 施工単価表 branches need a second substring to choose between eDaika4 and eDaika5,
            ' and a name matching none leaves k at 0 with no rows written.
            k = XlsToMdbUtiwake(xlsBook, sSheetName, lSheetNumber)
        ElseIf sSheetName.IndexOf("Ａ代価") > -1 Then
            k = XlsToMdbMeisai(xlsBook, sSheetName, lSheetNumber)
        ElseIf sSheetName.IndexOf("Ｂ代価") > -1 Then
            k = XlsToMdbDaika(xlsBook, sSheetName, lSheetNumber, genumReport.eDaika1)
        ElseIf sSheetName.IndexOf("Ｃ代価") > -1 Then
            k = XlsToMdbDaika(xlsBook, sSheetName, lSheetNumber, genumReport.eDaika2)
        ElseIf sSheetName.IndexOf("特殊単価表") > -1 Then
            k = XlsToMdbDaika(xlsBook, sSheetName, lSheetNumber, genumReport.eDaika3)
        ElseIf sSheetName.IndexOf("施工単価表") > -1 AndAlso sSheetName.IndexOf("Sxxx") > -1 Then
            '施工単価表（資材分）
            k = XlsToMdbDaika(xlsBook, sSheetName, lSheetNumber, genumReport.eDaika4)
        ElseIf sSheetName.IndexOf("施工単価表") > -1 AndAlso sSheetName.IndexOf("Jxxx") > -1 Then
            '施工単価表（労務分）
            k = XlsToMdbDaika(xlsBook, sSheetName, lSheetNumber, genumReport.eDaika5)
        End If

        ' Runs for all six report ids after every sheet, whichever branch ran, including ids this
        ' sheet added no rows to; eUtiwake is not among them.
        Call SetMdbStreamHeadUpperStand(genumReport.eMeisai)
        Call SetMdbStreamHeadUpperStand(genumReport.eDaika1)
        Call SetMdbStreamHeadUpperStand(genumReport.eDaika2)
        Call SetMdbStreamHeadUpperStand(genumReport.eDaika3)
        Call SetMdbStreamHeadUpperStand(genumReport.eDaika4)
        Call SetMdbStreamHeadUpperStand(genumReport.eDaika5)
        XlsToMdb = k

        ' ShowError runs while Err still holds the error, and Err is cleared only afterwards, so
        ' the error does not reach the caller.
        If Err.Number Then Call ShowError()
        If Err.Number Then Call Err.Clear()

    End Function

    ''' <summary>
    ''' Every row written gets ReportId eUtiwake and ReportNo 1. Only LineNo grows, continuing from
    ''' the highest LineNo already stored for eUtiwake, so several sheets of this kind form one
    ''' running list.
    ''' </summary>
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, sSheetName As String, lSheetNumber As Integer) As Integer
        '**************************************************************************
        '機能：対象とするフォーマットのシートからデータを取得する
        '引数：xlsBook   [in]  Excelデータブック
        '　　：sSheetName() As String  シート名
        '********************************************************************************
        On Error Resume Next

        Dim i, k, l, m, lLineNo, lHyoshiNo As Integer
        ' sCd is indexed by genumCol values; indexes eMusi through eLast are written to the
        ' columns whose names gsColName gives.
        Dim sCd(40), s, s1 As String
        Dim xlsSheet As XLSheet
        ' Set so that only the first row this call writes is flagged with BodyDelimiter 1.
        Dim blnBodyDelimiter As Boolean

        xlsSheet = xlsBook.Sheets(sSheetName)

        i = 0
        Dim maxRow As Integer = xlsSheet.Rows.Count
        With xlsSheet
            m = 0
            ' First pass sets m to the largest run of leading spaces, up to 10, in column 0 above
            ' the 直接工事費計 row. A cell starting with four spaces matches at l = 4, so m becomes at
            ' least 4. The second pass uses m to pick an indent level.
            For k = 0 To maxRow - 1
                s1 = .Item(k, 0).Text
                If InStr(s1, "直接工事費計") > 0 Then Exit For

                For l = 10 To 0 Step -1
                    If Left(s1, l) = Space(l) Then
                        If m < l Then m = l
                    End If
                Next
            Next

            lHyoshiNo = 1
            lLineNo = Database.ExecuteScalarNum("SELECT MAX(LineNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eUtiwake)
            lLineNo = lLineNo + 1
            If lLineNo <= 0 Then lLineNo = 1
            ' Blocks start at row 3: row k+1 holds the name, row k+2 the second text, unit and
            ' quantity, and column 6 of all three rows forms one joined text.
            k = 3
            blnBodyDelimiter = True
            Do While k < maxRow
                ' The stop test looks at the block's name row, so the 直接工事費計 row itself is never
                ' written.
                s1 = .Item(k + 1, 0).Text
                If InStr(s1, "直接工事費計") > 0 Then Exit Do

                Array.Clear(sCd, 0, sCd.Length)
                ' Every block starts from a cleared array with columns 18, 19 and 27 to 34 set to
                ' "0", so no value carries over from the previous block.
                sCd(18) = "0" : sCd(19) = "0" : sCd(27) = "0" : sCd(28) = "0" : sCd(29) = "0" : sCd(30) = "0" : sCd(31) = "0" : sCd(32) = "0" : sCd(33) = "0" : sCd(34) = "0"
                s1 = .Item(k + 1, 0).Text
                ' The name's leading spaces choose one of sCd(20) to sCd(24). With m = 6: no
                ' leading space goes to 20, two or three spaces to 21, four or five to 22, six or
                ' more to 24. A single space falls through to the Else and also goes to 24.
                If Left(s1, m) = Space(m) Then
                    sCd(24) = Trim(s1)
                ElseIf Left(s1, 6) = Space(6) Then
                    sCd(23) = Trim(s1)
                ElseIf Left(s1, 4) = Space(m - 2) Then
                    sCd(22) = Trim(s1)
                ElseIf Left(s1, 2) = Space(m - 4) Then
                    sCd(21) = Trim(s1)
                ElseIf Left(s1, 1) <> Space(1) Then
                    sCd(20) = Trim(s1)
                Else
                    sCd(24) = Trim(s1)
                End If

                sCd(25) = Trim(.Item(k + 2, 0).Text)
                sCd(26) = .Item(k + 2, 2).Text
                sCd(27) = CStr(ThatsNullNum(.Item(k + 2, 1).Text))
                ' Trim removes only the outer spaces, so a blank middle cell leaves two spaces
                ' inside the joined text.
                sCd(35) = Trim(.Item(k, 6).Text & " " & .Item(k + 1, 6).Text & " " & .Item(k + 2, 6).Text)

                'ユーザーコード
                s1 = ThatsNull(.Item(k + 2, 5).Text)
                ' A code such as "Ｂ…号" sets sCd(33) to the GetValNumber result and sCd(34) to the
                ' report id for its leading letter, half- or full-width J for eDaika5. A code
                ' matching no pattern leaves both at "0".
                If s1.Length > 0 Then
                    s = GetValNumber(s1)

                    If s1 Like "Ａ*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eMeisai
                    ElseIf s1 Like "Ｂ*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika1
                    ElseIf s1 Like "Ｃ*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika2
                    ElseIf s1 Like "特*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika3
                    ElseIf s1 Like "単*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika4
                    ElseIf s1 Like "[JＪ]*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika5
                    End If
                End If

                Database.AddNew("PdfStreamHead")
                Database.AddData("ReportId", genumReport.eUtiwake)
                Database.AddData("ReportNo", lHyoshiNo)
                Database.AddData("LineNo", lLineNo)
                Database.AddData("PageNo", lSheetNumber)
                ' The eUnit column is stored exactly as read; every other column is trimmed and
                ' passed through DeleteDoubleSpace.
                For l = genumCol.eMusi To genumCol.eLast
                    If l = genumCol.eUnit Then
                        Database.AddData(gsColName(l), sCd(l))
                    Else
                        Database.AddData(gsColName(l), DeleteDoubleSpace(Trim(sCd(l))))
                    End If
                Next

                If blnBodyDelimiter Then
                    Database.AddData("BodyDelimiter", 1)
                    blnBodyDelimiter = False
                End If

                ' Each row here follows the same order: AddNew, then AddData for every field, then
                ' AddUpdate.
                Database.AddUpdate()

                lLineNo = lLineNo + 1

                '3行ずつ読む
                k = k + 3
                ' Skips the rows that separate 40-row pages. Blocks start at 3, 6, …, 36; at k =
                ' 39, k + 1 = 40, so k jumps to 43, again offset 3 on the next page. That gives
                ' twelve blocks per page.
                If (k + 1) Mod 40 = 0 Then
                    k = k + 4
                End If
            Loop
        End With

        xlsSheet = Nothing

        ' Err holds the last error raised in this call under Resume Next, so the return is 0 only
        ' when no step failed.
        XlsToMdbUtiwake = Err.Number

        If Err.Number Then Call ShowError()
        If Err.Number Then Call Err.Clear()

    End Function

    ''' <summary>
    ''' Pages start at rows 0, 42, 84 and so on. Each page's top rows give a page number, name, unit
    ''' and amount, followed by twelve three-row detail blocks. Pages with the same number share one
    ''' ReportNo, and the detail rows keep counting LineNo across them.
    ''' </summary>
    Private Function XlsToMdbMeisai(ByRef xlsBook As C1XLBook, sSheetName As String, lSheetNumber As Integer) As Integer
        '**************************************************************************
        '機能：対象とするフォーマットのシートからデータを取得する
        '引数：xlsBook   [in]  Excelデータブック
        '　　：sSheetName() As String  シート名
        '********************************************************************************
        On Error Resume Next

        Dim s As String
        Dim k, l, lHyoshiNo, lLineNo, lPageNo As Integer
        Dim sCd(40) As String
        Dim s1, s2(), sMeisaiKey As String
        Dim xlsSheet As XLSheet
        Dim Kind As genumCol

        xlsSheet = xlsBook.Sheets(sSheetName)
        Dim maxRow As Integer = xlsSheet.Rows.Count

        ' Numbering carries on after rows left by earlier sheets. The -1 rows from
        ' XlsToMdbInitType make MAX return -1 on a fresh table, and that maps to 0. The header
        ' branch adds one before it first writes, so the first ReportNo is 1.
        lHyoshiNo = CInt(Database.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eMeisai))
        If lHyoshiNo <= 0 Then
            lHyoshiNo = 0
        End If

        ' PageNo is the sheet's index in the workbook, not a page within the sheet.
        lPageNo = lSheetNumber
        lLineNo = 1

        With xlsSheet
            k = 0
            ' GetValNumber's result is never empty, and sCd(33) keeps "0" if it fails, so the
            ' first page of each call always writes a header row.
            sMeisaiKey = ""

            Do While k < maxRow
                ' A 計 row ends the page's details; k moves to the next page start. From k = 30,
                ' Int(31 / 42) * 42 + 42 = 42; from k = 75, 84. Either way (k + 1) Mod 42 = 1 then
                ' selects the header branch.
                If InStr(.Item(k + 1, 0).Text, "        計") > 0 Then
                    k = Int((k + 1) / 42) * 42 + 43 - 1
                    If k >= maxRow Then Exit Do
                End If

                If (k + 1) Mod 42 = 1 Then

                    'Ｚ行（代価行の中間点）
                    Array.Clear(sCd, 0, sCd.Length)
                    sCd(18) = "0" : sCd(19) = "0" : sCd(27) = "0" : sCd(28) = "0" : sCd(29) = "0" : sCd(30) = "0" : sCd(31) = "0" : sCd(32) = "0" : sCd(33) = "0"
                    sCd(34) = genumReport.eMeisai
                    sCd(24) = Trim(.Item(k + 2, 0).Text)         '名称・摘要
                    s1 = Trim(ThatsNull(.Item(k + 2, 6).Text))
                    ' Collapses runs of spaces so Split yields one word per item. "A  B   C"
                    ' becomes "A B C", and s2(1) is "B". ReDim Preserve keeps s2(1) in range when
                    ' the text has a single word, leaving it Nothing.
                    Do While s1.IndexOf("  ") > 0
                        s1 = Replace(s1, "  ", " ")
                    Loop
                    s2 = Split(s1, " ")
                    ReDim Preserve s2(2)
                    sCd(26) = s2(1)                                        '単位
                    sCd(27) = GetNumInText(.Item(k + 2, 6).Text)        '代価締掛高
                    sCd(33) = GetValNumber(Trim(.Item(k + 1, 0).Text)) '明細書№

                    ' A header row with LineNo 0 is written only when the page number differs from
                    ' the last one. A new header also resets lLineNo to 1, so detail rows under
                    ' each header run 1, 2, 3 and so on.
                    If sMeisaiKey = sCd(33) Then
                        'continue
                    Else
                        lHyoshiNo = lHyoshiNo + 1
                        lLineNo = 1
                        Database.AddNew("PdfStreamHead")
                        Database.AddData("ReportId", genumReport.eMeisai)
                        Database.AddData("ReportNo", lHyoshiNo)
                        Database.AddData("LineNo", 0)
                        Database.AddData("PageNo", lPageNo)
                        For Kind = genumCol.eMusi To genumCol.eLast
                            If Kind = genumCol.eUnit Then
                                Database.AddData(gsColName(Kind), sCd(Kind))
                            Else
                                Database.AddData(gsColName(Kind), DeleteDoubleSpace(Trim(sCd(Kind))))
                            End If
                        Next
                        Database.AddUpdate()

                        sMeisaiKey = sCd(33)
                    End If

                    ' Skips the page's top rows; the first detail block of the page is then read
                    ' from rows 5 to 7 in this same pass.
                    k = k + 5
                End If

                'Ｚ行（代価行の中間点以外）
                Array.Clear(sCd, 0, sCd.Length)
                sCd(18) = "0" : sCd(19) = "0" : sCd(27) = "0" : sCd(28) = "0" : sCd(29) = "0" : sCd(30) = "0" : sCd(31) = "0" : sCd(32) = "0" : sCd(33) = "0" : sCd(34) = "0"
                ' Unlike the eUtiwake reader, the name always goes to sCd(24), with no indent
                ' level chosen.
                sCd(24) = Trim(.Item(k + 1, 0).Text)
                sCd(25) = Trim(.Item(k + 2, 0).Text)
                sCd(26) = Trim(.Item(k + 2, 2).Text)
                sCd(27) = CStr(ThatsNullNum(Trim(.Item(k + 2, 1).Text)))
                sCd(35) = Trim(.Item(k, 6).Text & " " & .Item(k + 1, 6).Text & " " & .Item(k + 2, 6).Text)

                'ユーザーコード
                s1 = ThatsNull(.Item(k + 2, 5).Text)
                If s1.Length > 0 Then
                    s = GetValNumber(s1)
                    If s1 Like "Ａ*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eMeisai
                    ElseIf s1 Like "Ｂ*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika1
                    ElseIf s1 Like "Ｃ*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika2
                    ElseIf s1 Like "特*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika3
                    ElseIf s1 Like "単*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika4
                    ElseIf s1 Like "[JＪ]*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika5
                    End If
                End If

                Database.AddNew("PdfStreamHead")
                Database.AddData("ReportId", genumReport.eMeisai)
                Database.AddData("ReportNo", lHyoshiNo)
                Database.AddData("LineNo", lLineNo)
                Database.AddData("PageNo", lPageNo)
                For l = genumCol.eMusi To genumCol.eLast
                    If l = genumCol.eUnit Then
                        Database.AddData(gsColName(l), sCd(l))
                    Else
                        Database.AddData(gsColName(l), DeleteDoubleSpace(Trim(sCd(l))))
                    End If
                Next
                Database.AddUpdate()

                lLineNo = lLineNo + 1

                '3行ずつ読む
                k = k + 3

                ' Detail blocks start at 5, 8, …, 38; at k = 41, k + 1 = 42, so k becomes 42, the
                ' next page's top row.
                If (k + 1) Mod 42 = 0 Then
                    k = k + 1
                End If
            Loop
        End With

        xlsSheet = Nothing

        ' As in the other readers, the last error raised in this call is returned before it is
        ' reported and cleared.
        XlsToMdbMeisai = Err.Number

        If Err.Number Then Call ShowError()
        If Err.Number Then Call Err.Clear()

    End Function

    ''' <summary>
    ''' Follows XlsToMdbMeisai page for page, but writes its rows under eReport. Its header also
    ''' reads row k+3 into sCd(25).
    ''' </summary>
    Private Function XlsToMdbDaika(ByRef xlsBook As C1XLBook, sSheetName As String, lSheetNumber As Integer, eReport As genumReport) As Integer
        '**************************************************************************
        '機能：対象とするフォーマットのシートからデータを取得する
        '引数：xlsBook   [in]  Excelデータブック
        '　　：sSheetName() As String  シート名
        '　　：eReport 代価表ID
        '********************************************************************************
        On Error Resume Next

        Dim s As String
        Dim k, lHyoshiNo, lLineNo, lPageNo As Integer
        Dim sCd(40), s1, s2(), sMeisaiKey As String
        Dim xlsSheet As XLSheet
        Dim Kind As genumCol
        Dim Buffer As String

        xlsSheet = xlsBook.Sheets(sSheetName)
        Dim maxRow As Integer = xlsSheet.Rows.Count

        ' Numbering is kept per eReport, so each of eDaika1 to eDaika5 counts its own ReportNo
        ' from the -1 row XlsToMdbInitType left for it.
        lHyoshiNo = CInt(Database.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & eReport))
        If lHyoshiNo <= 0 Then
            lHyoshiNo = 0
        End If

        lPageNo = lSheetNumber
        lLineNo = 1

        With xlsSheet
            k = 0
            sMeisaiKey = ""

            Do While k < maxRow
                If InStr(.Item(k + 1, 0).Text, "        計") > 0 Then
                    k = Int((k + 1) / 42) * 42 + 43 - 1
                    If k >= maxRow Then Exit Do
                End If

                If (k + 1) Mod 42 = 1 Then

                    'Ｚ行（代価行の中間点）
                    Array.Clear(sCd, 0, sCd.Length)
                    sCd(18) = "0" : sCd(19) = "0" : sCd(27) = "0" : sCd(28) = "0" : sCd(29) = "0" : sCd(30) = "0" : sCd(31) = "0" : sCd(32) = "0" : sCd(33) = "0"
                    sCd(34) = eReport
                    sCd(24) = Trim(.Item(k + 2, 0).Text)         '名称・摘要
                    Buffer = Trim(.Item(k + 3, 0).Text)                           'コード・規格
                    ' Strips surrounding full-width parentheses and then one trailing comma.
                    ' "（ABC,）" becomes "ABC," and then "ABC"; text without both parentheses is
                    ' kept as read.
                    If Buffer.Length > 0 AndAlso Buffer.Substring(0, 1) = "（" AndAlso Buffer.Substring(Buffer.Length - 1, 1) = "）" Then
                        Buffer = Trim(Buffer.Substring(1, Buffer.Length - 2))
                        If Buffer.Substring(Buffer.Length - 1, 1) = "," Then
                            Buffer = Trim(Buffer.Substring(0, Buffer.Length - 1))
                        End If
                    End If
                    sCd(25) = Buffer
                    s1 = Trim(ThatsNull(.Item(k + 2, 6).Text))
                    Do While s1.IndexOf("  ") > 0
                        s1 = Replace(s1, "  ", " ")
                    Loop
                    s2 = Split(s1, " ")
                    ReDim Preserve s2(2)
                    sCd(26) = s2(1)
                    sCd(27) = GetNumInText(.Item(k + 2, 6).Text)
                    sCd(33) = GetValNumber(Trim(.Item(k + 1, 0).Text)) '明細書№

                    ' The same page-number test as XlsToMdbMeisai decides between a new header row
                    ' and a continued ReportNo.
                    If sMeisaiKey = sCd(33) Then
                        'continue
                    Else
                        lHyoshiNo = lHyoshiNo + 1
                        lLineNo = 1
                        Database.AddNew("PdfStreamHead")
                        Database.AddData("ReportId", eReport)
                        Database.AddData("ReportNo", lHyoshiNo)
                        Database.AddData("LineNo", 0)
                        Database.AddData("PageNo", lPageNo)
                        For Kind = genumCol.eMusi To genumCol.eLast
                            If Kind = genumCol.eUnit Then
                                Database.AddData(gsColName(Kind), sCd(Kind))
                            Else
                                Database.AddData(gsColName(Kind), DeleteDoubleSpace(Trim(sCd(Kind))))
                            End If
                        Next
                        Database.AddUpdate()

                        sMeisaiKey = sCd(33)
                    End If

                    k = k + 5
                End If

                'Ｚ行（代価行の中間点以外）
                Array.Clear(sCd, 0, sCd.Length)
                sCd(18) = "0" : sCd(19) = "0" : sCd(27) = "0" : sCd(28) = "0" : sCd(29) = "0" : sCd(30) = "0" : sCd(31) = "0" : sCd(32) = "0" : sCd(33) = "0" : sCd(34) = "0"
                sCd(24) = Trim(.Item(k + 1, 0).Text)
                sCd(25) = Trim(.Item(k + 2, 0).Text)
                sCd(26) = Trim(.Item(k + 2, 2).Text)
                sCd(27) = CStr(ThatsNullNum(Trim(.Item(k + 2, 1).Text)))
                sCd(35) = Trim(.Item(k, 6).Text & " " & .Item(k + 1, 6).Text & " " & .Item(k + 2, 6).Text)

                'ユーザーコード
                s1 = ThatsNull(.Item(k + 2, 5).Text)
                If s1.Length > 0 Then
                    s = GetValNumber(s1)
                    If s1 Like "Ａ*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eMeisai
                    ElseIf s1 Like "Ｂ*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika1
                    ElseIf s1 Like "Ｃ*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika2
                    ElseIf s1 Like "特*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika3
                    ElseIf s1 Like "単*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika4
                    ElseIf s1 Like "[JＪ]*号" Then
                        sCd(33) = s
                        sCd(34) = genumReport.eDaika5
                    End If
                End If

                Database.AddNew("PdfStreamHead")
                Database.AddData("ReportId", eReport)
                Database.AddData("ReportNo", lHyoshiNo)
                Database.AddData("LineNo", lLineNo)
                Database.AddData("PageNo", lPageNo)
                For Kind = genumCol.eMusi To genumCol.eLast
                    If Kind = genumCol.eUnit Then
                        Database.AddData(gsColName(Kind), sCd(Kind))
                    Else
                        Database.AddData(gsColName(Kind), DeleteDoubleSpace(Trim(sCd(Kind))))
                    End If
                Next
                Database.AddUpdate()

                lLineNo = lLineNo + 1

                '3行ずつ読む
                k = k + 3

                ' The same 42-row stepping as XlsToMdbMeisai: blocks at 5 to 38, then a jump to
                ' the next page start.
                If (k + 1) Mod 42 = 0 Then
                    k = k + 1
                End If
            Loop
        End With

        xlsSheet = Nothing

        XlsToMdbDaika = Err.Number

        If Err.Number Then Call ShowError()
        If Err.Number Then Call Err.Clear()

    End Function

    ''' <summary>
    ''' Splits on "-" and combines the parts as first * 1000 + second, returned as text. If
    ''' GetNumInText yields 30 and 1 for the two halves, the result is "30001". ReDim Preserve keeps
    ''' as0(1) in range when the text has no hyphen. With no error handler here, a failure returns
    ''' to the caller, whose Resume Next skips the assignment.
    ''' </summary>
    Private Function GetValNumber(s As String) As String
        Dim i, j As Integer
        Dim as0() As String

        'A0030-0001
        as0 = Split(s, "-")
        ReDim Preserve as0(1)
        i = CInt(GetNumInText(as0(0)))
        j = Val(GetNumInText(as0(1)))
        GetValNumber = i * 1000 + j
    End Function

End Class
