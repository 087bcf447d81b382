' Reads the sheets of a C1Excel workbook and writes their rows into the PdfStreamHead data through
' Database and SaveDBLineData. XlsToMdbInitType seeds one placeholder head row (ReportNo -1) for
' each of genumReport.eDaika1 and eDaika2. XlsToMdb is then called once per sheet and sends it to
' XlsToMdbKeihi, XlsToMdbUtiwake or XlsToMdbDaika, chosen by the sheet name or by the title in
' column 9. mlCalcSheetCount is the only state shared between calls; it places each sheet's band
' on the progress bar. Each reader runs under On Error Resume Next, shows and clears its own
' error, and returns its error number.
Option Strict Off
Option Explicit On

Imports C1.C1Excel

Public Class WorkbookImporter
    ''' <summary>
    ''' Counts the XlsToMdb calls made on this instance. It is set to zero only in the constructor,
    ''' so one instance should read one workbook, with each sheet passed once.
    ''' </summary>
    Private mlCalcSheetCount As Integer

    '********************************************************************************
    '*  General procedures                                                          *
    '********************************************************************************
    '----- [ GetFileNames ] -----
    Public Sub GetFileNames(ByRef sFileNames() As String)

        On Error Resume Next

        ' Always returns a one-element array holding an empty string, whatever the caller passed
        ' in.
        ReDim sFileNames(0)
        sFileNames(0) = ""

    End Sub

    '----- [ GetSheetNames ] -----
    Public Sub GetSheetNames(ByRef sSheetNames() As String)

        On Error Resume Next

        ' Always returns a single "*" entry.
        ReDim sSheetNames(0)
        sSheetNames(0) = "*"

    End Sub

    '----- [ GetDocumentNames ] -----
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)

        On Error Resume Next

        ' Writes only these fixed slots, so the caller must pass an array of at least (2, 8) and
        ' keep its other entries. Column 6 pairs with "内訳書" and column 7 with "代価表", the same
        ' numbers the readers store in vData(34) for those reference kinds.
        sDocumentNames(0, 4) = "経費計算書"
        sDocumentNames(0, 6) = "内訳書"
        sDocumentNames(1, 6) = "第,号内訳書"
        sDocumentNames(0, 7) = "代価表"
        sDocumentNames(1, 7) = "第,号代価表"

    End Sub

    '----- [ XlsToMdbInitType ] -----
    Public Function XlsToMdbInitType() As Integer

        'PdfStreamHeadの初期化
        With Database
            ' The ReportNo of -1 marks a placeholder. XlsToMdbUtiwake and XlsToMdbDaika treat a
            ' MAX(ReportNo) of -1 as "nothing read yet" and start numbering at 1.
            .AddNew("PdfStreamHead")
            .AddData("ReportId", genumReport.eDaika1)
            .AddData("ReportNo", -1)
            .AddData("LineNo", -1)
            .AddData("PageNo", -1)
            .AddData("Level3", "UserCodeFormat")
            .AddData("hName", "第,号内訳書")
            .AddUpdate()

            .AddNew("PdfStreamHead")
            .AddData("ReportId", genumReport.eDaika2)
            .AddData("ReportNo", -1)
            .AddData("LineNo", -1)
            .AddData("PageNo", -1)
            .AddData("Level3", "UserCodeFormat")
            .AddData("hName", "第,号代価表")
            .AddUpdate()
        End With

    End Function

    '----- [ XlsToMdb ] -----
    Public Function XlsToMdb(ByRef xlsBook As C1XLBook, ByRef sSheetName As String) As Integer

        On Error Resume Next

        Dim lRet As Integer
        Dim lMsgStartEachSheet As Integer
        Dim lMsgEndEachSheet As Integer

        ' OCXの不具合により、直うち記号を分解して入っている場合がある為
        ReplaceNotReadUnicode(xlsBook.Sheets(sSheetName), 13221, "m3")
        ReplaceNotReadUnicode(xlsBook.Sheets(sSheetName), 8467, "L")

        ' The progress bar is split into equal bands, one per sheet, chosen by how many sheets
        ' this instance has already read. For example, with 3 sheets the second call reports from
        ' 33 to 66, and the last sheet ends at 100.
        lMsgStartEachSheet = Int(100 / xlsBook.Sheets.Count) * mlCalcSheetCount
        ' The last sheet is pinned to 100 because Int truncates. With 3 sheets, 3 × 33 ends at 99.
        If mlCalcSheetCount + 1 = xlsBook.Sheets.Count Then
            lMsgEndEachSheet = 100
        Else
            lMsgEndEachSheet = Int(100 / xlsBook.Sheets.Count) * (mlCalcSheetCount + 1)
        End If
        mlCalcSheetCount = mlCalcSheetCount + 1

        ' A sheet named "費目" always goes to XlsToMdbKeihi. Any other sheet is sorted by its title
        ' cell (1, 9) with half-width spaces removed, then by (2, 9) for "代価表" only. A sheet
        ' matching none of these is skipped, and lRet stays 0.
        Select Case sSheetName
            Case "費目"
                lRet = XlsToMdbKeihi(xlsBook, "経費計算書を読込中...", "3/4", lMsgStartEachSheet, lMsgEndEachSheet)
            Case Else
                Select Case Replace(xlsBook.Sheets(sSheetName)(1, 9).Text, " ", "")
                    Case "内訳書"
                        lRet = XlsToMdbUtiwake(xlsBook, sSheetName, "内訳書を読込中...", "3/4", lMsgStartEachSheet, lMsgEndEachSheet)
                    Case "代価表"
                        lRet = XlsToMdbDaika(xlsBook, sSheetName, "代価表を読込中...", "3/4", lMsgStartEachSheet, lMsgEndEachSheet)
                    Case Else
                        If Replace(xlsBook.Sheets(sSheetName)(2, 9).Text, " ", "") = "代価表" Then
                            lRet = XlsToMdbDaika(xlsBook, sSheetName, "代価表を読込中...", "3/4", lMsgStartEachSheet, lMsgEndEachSheet)
                        End If
                End Select
        End Select

        ' レポートID:6,7 PdfStreamHead 未入力項目設定
        SetMdbStreamHeadUpperStand(genumReport.eDaika1)
        SetMdbStreamHeadUpperStand(genumReport.eDaika2)

        ' lRet is the helper's error number. The helper has already shown and cleared that error,
        ' so the check below only reacts to errors raised in this function's own statements.
        XlsToMdb = lRet

        If Err.Number Then Call ShowError()
        If Err.Number Then Err.Clear()

    End Function

    '----- [ XlsToMdbKeihi ] -----
    Private Function XlsToMdbKeihi(ByRef xlsBook As C1XLBook, sMsg1 As String, sMsg2 As String, lMsgStart As Integer, lMsgEnd As Integer) As Integer

        On Error Resume Next

        Dim i As Integer
        Dim lRow As Integer
        Dim lPage As Integer
        Dim lLineNo As Integer
        Dim vData(40) As String

        Dim sData As String

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)


        ' The sheet name is fixed here rather than taken from the caller, so only a sheet named
        ' "費目" can be read this way.
        With xlsBook.Sheets("費目")
            ' 大行の数
            lRow = .Rows.Count

            lPage = 1
            lLineNo = 1

            i = 2
            ' Each item takes two rows: i and i + 1. The loop stops early at the first pair whose
            ' column-1 text contains "共通仮設費". Items found after that are not imported.
            Do While i < lRow - 3
                ' 初期化
                Select Case InStr(Replace(.Item(i, 1).Text & .Item(i + 1, 1).Text, " ", ""), "共通仮設費")
                    Case 0
                    Case Else
                        Exit Do
                End Select

                ' vData is reused for every item, so it is cleared first to stop values from the
                ' previous item leaking in. The numeric slots are then set back to "0".
                Array.Clear(vData, 0, vData.Length)

                vData(18) = "0"
                vData(19) = "0"
                vData(27) = "0"
                vData(28) = "0"
                vData(29) = "0"
                vData(30) = "0"
                vData(31) = "0"
                vData(32) = "0"
                vData(33) = "0"
                vData(34) = "0"

                ' 項目名
                If (.Item(i, 0).Text & .Item(i + 1, 0).Text) <> "" Then
                    vData(21) = Trim$(.Item(i, 0).Text & " " & .Item(i + 1, 0).Text)
                ElseIf (.Item(i, 1).Text & .Item(i + 1, 1).Text) <> "" Then
                    vData(24) = Trim$(.Item(i, 1).Text & " " & .Item(i + 1, 1).Text)
                End If
                If Replace(vData(21), " ", "") = "本工事費" Then
                    vData(21) = ""
                End If
                ' Turns a spaced variant such as "直接 工事費" into the unspaced form.
                If Replace(vData(24), " ", "") = "直接工事費" Then
                    vData(24) = "直接工事費"
                End If

                '規 格
                vData(25) = Trim$(.Item(i, 2).Text & " " & .Item(i + 1, 2).Text)
                ' 単位
                vData(26) = Trim$(.Item(i + 1, 3).Text)

                ' 数 量
                vData(27) = ThatsNullNum(.Item(i + 1, 5).Text)

                sData = Replace(Trim$(.Item(i + 1, 12).Text), " ", "")
                ' A reference in column 12 stores the number from GetNumInText in vData(33). The
                ' kind goes in vData(34): 6 for "内訳書", 7 for "代価表". For "代価表", hyphens are removed
                ' first, so a code such as 3-12 is passed on as 312.
                If sData Like "第*号内訳書参照" Then
                    sData = GetNumInText(sData)
                    vData(33) = sData
                    vData(34) = 6
                ElseIf sData Like "第*号代価表参照" Then
                    sData = Replace(sData, "-", "")
                    sData = GetNumInText(sData)
                    vData(33) = sData
                    vData(34) = 7
                End If

                vData(35) = ""

                If vData(24) <> "" Then
                    ' Every saved row goes to report number 1 of eUtiwake. lLineNo still advances
                    ' for unsaved rows, so saved line numbers can have gaps.
                    Call SaveDBLineData(genumReport.eUtiwake, 1, lLineNo, lPage, vData)
                End If

                lLineNo = lLineNo + 1
                i = i + 2

                ' 一改行ごとにページコントロールを改行
                If i Mod 32 = 0 Then
                    lPage = lPage + 1
                    i = i + 4
                End If

            Loop

        End With

        XlsToMdbKeihi = Err.Number

        If Err.Number Then Call ShowError()
        If Err.Number Then Err.Clear()

    End Function

    '----- [ XlsToMdbUtiwake ] -----
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1XLBook, ByRef sSheetName As String, sMsg1 As String, sMsg2 As String, lMsgStart As Integer, lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim i As Integer
        Dim lRow As Integer
        Dim lPage As Integer
        Dim lLineNo As Integer
        Dim vData(40) As String

        Dim lPart As Integer
        Dim daihyou As Integer
        Dim lDaikaCode As Integer

        Dim sTmpKoumoku As String
        Dim sTmpKikaku As String
        Dim sBasyo As String

        Dim vDaihyou() As String

        sTmpKoumoku = ""
        sBasyo = ""

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        With xlsBook.Sheets(sSheetName)
            ' 大行の数
            lRow = .Rows.Count

            lPage = 1
            lLineNo = 1
            i = 0
            sTmpKoumoku = ""

            ' The next sheet continues after the highest ReportNo already stored for eDaika1. This
            ' lets several "内訳書" sheets share one numbering.
            daihyou = Convert.ToInt32(Database.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eDaika1))
            If daihyou = -1 Then daihyou = 0

            Do While i < lRow - 1
                ' 工事名他すっとばし
                If Replace(.Item(i, 9).Text, " ", "") = "内訳書" Or Replace(.Item(i + 1, 9).Text, " ", "") = "内訳書" Then

                    If Replace(.Item(i + 1, 9).Text, " ", "") = "内訳書" Then i += 1
                    ' This maps the row position into the sheet's band. For example, start 33, end
                    ' 66, i = 50 and lRow = 100 give Int(16.5) + 33 = 49.
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int((i / lRow) * (lMsgEnd - lMsgStart)) + lMsgStart)

                    ' 初期化
                    Array.Clear(vData, 0, vData.Length)

                    vData(18) = "0"
                    vData(19) = "0"
                    vData(27) = "0"
                    vData(28) = "0"
                    vData(29) = "0"
                    vData(30) = "0"
                    vData(31) = "0"
                    vData(32) = "0"
                    vData(33) = "0"
                    vData(34) = 6
                    vData(24) = .Item(i + 2, 4).Text
                    vData(26) = .Item(i + 3, 22).Text
                    vData(27) = ThatsNullNum(.Item(i + 3, 21).Text)
                    vData(33) = ThatsNullNum(.Item(i, 2).Text)

                    If sTmpKoumoku = vData(33) Then
                        lPage = lPage + 1
                    Else
                        lPage = lPage + 1
                        daihyou = daihyou + 1
                        lLineNo = 1
                        Call SaveDBLineData(genumReport.eDaika1, daihyou, 0, lPage, vData)
                        sTmpKoumoku = vData(33)
                    End If

                    i = i + 6
                End If
                ' Skips the two-row column heading when it follows. The match is exact, spaces
                ' included.
                If .Item(i + 1, 4).Text = "種     別  ･  細     別" Then
                    i = i + 2
                End If

                ' 初期化
                Array.Clear(vData, 0, vData.Length)

                vData(18) = "0"
                vData(19) = "0"
                vData(27) = "0"
                vData(28) = "0"
                vData(29) = "0"
                vData(30) = "0"
                vData(31) = "0"
                vData(32) = "0"
                vData(33) = "0"
                vData(34) = "0"

                ' 項目名
                vData(24) = Trim$(.Item(i, 4).Text & " " & .Item(i + 1, 4).Text)
                ' sBasyo keeps the last non-empty item name. A row that has a spec but no name is
                ' saved under that name.
                If vData(24) <> "" Then
                    sBasyo = vData(24)
                End If

                ' 規格
                ' Ｈ＊・Ｃ＊・Ｗ＊が入れ違いの場合
                If Replace(StrConv(.Item(i, 8).Text & .Item(i, 9).Text & .Item(i, 10).Text, vbNarrow), " ", "") = "HCW" Then
                    vData(25) = "H" & Trim$(.Item(i + 1, 8).Text & " C" & .Item(i + 1, 9).Text & " W" & .Item(i + 1, 10).Text)
                Else
                    vData(25) = Trim$(.Item(i, 8).Text & " " & .Item(i + 1, 8).Text & " " & .Item(i + 1, 9).Text & " " & .Item(i + 1, 10).Text)
                End If

                ' 単位
                vData(26) = Trim$(.Item(i + 1, 11).Text)

                ' 数 量
                vData(27) = ThatsNullNum(.Item(i, 13).Text)

                sTmpKikaku = Replace(.Item(i + 1, 20).Text, " ", "")
                If InStr(sTmpKikaku, "内訳書") Then
                    ' -----------------------------------------
                    ' 内訳書Ｎｏ検索
                    ' -----------------------------------------
                    sTmpKikaku = GetNumInText(sTmpKikaku)
                    vData(33) = sTmpKikaku
                    vData(34) = 6
                ElseIf InStr(Replace(.Item(i + 1, 20).Text, " ", ""), "代価表") Then

                    ' This keeps the text between the first character and "号". For example,
                    ' "第3-A-12号代価表参照" becomes "3-A-12".
                    sTmpKikaku = Mid(sTmpKikaku, 2, InStr(sTmpKikaku, "号") - 2) ' 2013/01/09
                    vDaihyou = Split(sTmpKikaku, "-")
                    lDaikaCode = 0
                    ' Each hyphen-separated part fills a base-1000 digit, with the rightmost part
                    ' worth 1. A non-numeric part uses its first letter's code minus 65 plus 100,
                    ' so A is 100. For example, "3-A-12" gives 12 + 100×1000 + 3×1000000 =
                    ' 3100012.
                    For lPart = UBound(vDaihyou) To 0 Step -1
                        If IsNumeric(vDaihyou(lPart)) Then
                            lDaikaCode = lDaikaCode + (ThatsNullNum(vDaihyou(lPart)) * (1000 ^ Math.Abs(lPart - UBound(vDaihyou))))
                        Else
                            lDaikaCode = lDaikaCode + ((Asc(UCase(vDaihyou(lPart))) - 65 + 100) * (1000 ^ Math.Abs(lPart - UBound(vDaihyou))))
                        End If
                    Next

                    vData(33) = lDaikaCode

                    vData(34) = 7
                End If


                ' vData(35) takes the text on the item's first row in column 20. The reference
                ' itself is read from the second row.
                vData(35) = .Item(i, 20).Text


                ' 項目がある時に保存
                If (vData(24) & vData(25)) <> "" Then
                    If vData(24) = "" Then
                        vData(24) = sBasyo
                    End If
                    ' Lines are filed under the current daihyou, so rows before the first header
                    ' go under the starting number from MAX(ReportNo).
                    SaveDBLineData(genumReport.eDaika1, daihyou, lLineNo, lPage, vData)
                End If

                lLineNo = lLineNo + 1
                i = i + 2

            Loop

        End With

        XlsToMdbUtiwake = Err.Number

        If Err.Number Then Call ShowError()
        If Err.Number Then Err.Clear()

    End Function

    '----- [ XlsToMdbDaika ] -----
    Private Function XlsToMdbDaika(ByRef xlsBook As C1XLBook, ByRef sSheetName As String, sMsg1 As String, sMsg2 As String, lMsgStart As Integer, lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim i As Integer
        Dim lRow As Integer
        Dim lPage As Integer
        Dim lLineNo As Integer
        Dim vData(40) As String
        Dim blnFlg As Boolean

        Dim lPart As Integer
        Dim daihyou As Integer
        Dim lDaikaCode As Integer

        Dim sTmpKoumoku As String
        Dim sTmpKikaku As String
        Dim sBasyo As String

        Dim vDaihyou() As String

        sTmpKoumoku = ""
        sBasyo = ""

        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        With xlsBook.Sheets(sSheetName)
            ' 大行の数
            lRow = .Rows.Count

            lPage = 1
            lLineNo = 1
            i = 0
            sTmpKoumoku = ""

            daihyou = Convert.ToInt32(Database.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eDaika2))
            If daihyou = -1 Then daihyou = 0
            ' Starting true makes the first pass search forward for the first "代価表" title. Rows
            ' above it are never read as items.
            blnFlg = True

            Do While i < lRow - 1
                ' 工事名他すっとばし
                If Replace(.Item(i + 1, 4).Text, " ", "") = "諸雑費" Then
                    blnFlg = True
                End If
                If blnFlg Then
                    ' 代価表を選択
                    For i = i To lRow - 1
                        If Replace(.Item(i, 9).Text, " ", "") = "代価表" Then
                            Exit For
                        End If
                    Next
                    ' With no further title the function leaves the loop and returns the current
                    ' error number. Rows already saved remain.
                    If i >= lRow Then GoTo GOTO_NoData
                    blnFlg = False
                End If

                If Replace(.Item(i, 9).Text, " ", "") = "代価表" Then
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int((i / lRow) * (lMsgEnd - lMsgStart)) + lMsgStart)
                    ' 初期化
                    Array.Clear(vData, 0, vData.Length)

                    vData(18) = "0"
                    vData(19) = "0"
                    vData(27) = "0"
                    vData(28) = "0"
                    vData(29) = "0"
                    vData(30) = "0"
                    vData(31) = "0"
                    vData(32) = "0"
                    vData(33) = "0"
                    vData(34) = 7
                    vData(24) = Trim(.Item(i + 1, 4).Text & " " & .Item(i + 2, 4).Text)
                    vData(25) = ""
                    vData(26) = .Item(i + 3, 22).Text
                    vData(27) = ThatsNullNum(.Item(i + 3, 21).Text)

                    ' Unlike in the item references, the header code in cell (i, 2) is taken
                    ' whole, with no characters removed, before the same base-1000 encoding.
                    sTmpKikaku = Trim$(.Item(i, 2).Text)

                    '代価CD算出処理    2013/01/18
                    vDaihyou = Split(sTmpKikaku, "-")
                    lDaikaCode = 0
                    For lPart = UBound(vDaihyou) To 0 Step -1
                        If IsNumeric(vDaihyou(lPart)) Then
                            lDaikaCode = lDaikaCode + (ThatsNullNum(vDaihyou(lPart)) * (1000 ^ Math.Abs(lPart - UBound(vDaihyou))))
                        Else
                            lDaikaCode = lDaikaCode + ((Asc(UCase(vDaihyou(lPart))) - 65 + 100) * (1000 ^ Math.Abs(lPart - UBound(vDaihyou))))
                        End If
                    Next

                    vData(33) = lDaikaCode

                    If sTmpKoumoku = vData(33) Then
                        lPage = lPage + 1
                    Else
                        lPage = lPage + 1
                        daihyou += 1
                        lLineNo = 1
                        Call SaveDBLineData(genumReport.eDaika2, daihyou, 0, lPage, vData)
                        sTmpKoumoku = vData(33)
                    End If

                    i = i + 6
                End If

                ' 初期化
                Array.Clear(vData, 0, vData.Length)

                vData(18) = "0"
                vData(19) = "0"
                vData(27) = "0"
                vData(28) = "0"
                vData(29) = "0"
                vData(30) = "0"
                vData(31) = "0"
                vData(32) = "0"
                vData(33) = "0"
                vData(34) = "0"

                ' 項目名
                If .Item(i + 1, 4).Text <> "" Then
                    sBasyo = .Item(i + 1, 4).Text
                End If
                If .Item(i + 1, 4).Text <> "" Or .Item(i + 1, 6).Text <> "" Then
                    vData(24) = Trim(sBasyo & " " & .Item(i + 1, 6).Text)
                End If

                ' 規格
                ' Ｈ＊・Ｃ＊・Ｗ＊が入れ違いの場合
                If Replace(StrConv(.Item(i, 8).Text & .Item(i, 9).Text & .Item(i, 10).Text, vbNarrow), " ", "") = "HCW" Then
                    ' Same H/C/W handling as in XlsToMdbUtiwake, except the H value passes through
                    ' ThatsNull first.
                    vData(25) = "H" & Trim(ThatsNull(.Item(i + 1, 8).Text) & " C" & .Item(i + 1, 9).Text & " W" & .Item(i + 1, 10).Text)
                Else
                    vData(25) = Trim(.Item(i, 8).Text & " " & .Item(i + 1, 8).Text & " " & .Item(i + 1, 9).Text & " " & .Item(i + 1, 10).Text)
                End If

                ' 単位
                vData(26) = Trim(.Item(i + 1, 11).Text)

                ' 数 量
                vData(27) = ThatsNullNum(.Item(i, 13).Text)

                sTmpKikaku = Replace(.Item(i + 1, 20).Text, " ", "")
                If InStr(sTmpKikaku, "内訳書") Then
                    ' -----------------------------------------
                    ' 内訳書Ｎｏ検索
                    ' -----------------------------------------
                    sTmpKikaku = GetNumInText(sTmpKikaku)
                    vData(33) = sTmpKikaku
                    vData(34) = 6
                ElseIf InStr(Replace(.Item(i + 1, 20).Text, " ", ""), "代価表") Then

                    sTmpKikaku = Mid(sTmpKikaku, 2, InStr(sTmpKikaku, "号") - 2) ' 2013/01/09
                    vDaihyou = Split(sTmpKikaku, "-")
                    lDaikaCode = 0
                    For lPart = UBound(vDaihyou) To 0 Step -1
                        If IsNumeric(vDaihyou(lPart)) Then
                            lDaikaCode = lDaikaCode + (ThatsNullNum(vDaihyou(lPart)) * (1000 ^ Math.Abs(lPart - UBound(vDaihyou))))
                        Else
                            lDaikaCode = lDaikaCode + ((Asc(UCase(vDaihyou(lPart))) - 65 + 100) * (1000 ^ Math.Abs(lPart - UBound(vDaihyou))))
                        End If
                    Next

                    vData(33) = lDaikaCode

                    vData(34) = 7
                End If

                vData(35) = .Item(i, 20).Text

                ' 項目がある時に保存
                If (vData(24) & vData(25)) <> "" Then
                    ' Unlike XlsToMdbUtiwake, an item with an empty name is saved without filling
                    ' in sBasyo.
                    Call SaveDBLineData(genumReport.eDaika2, daihyou, lLineNo, lPage, vData)
                End If

                lLineNo = lLineNo + 1
                i = i + 2

            Loop

        End With

GOTO_NoData:
        XlsToMdbDaika = Err.Number

        If Err.Number Then Call ShowError()
        If Err.Number Then Err.Clear()

    End Function

    Private Sub Class_Initialize_Renamed()

        ' Runs from New, so each instance starts its progress bands at the first sheet.
        mlCalcSheetCount = 0

    End Sub

#Region "New初期化"
    '----- [ New ] -----
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
#End Region

End Class
