' Reads two fixed worksheets of a C1Excel workbook and writes their records as rows of the
' "PdfStreamHead" table through the Database helper. XlsToMdb picks a reader by sheet name and
' gives it its own slice of the progress range. Each reader fills the string array sCols, indexed
' by genumCol value, for every record and writes slots eMusi through eLast under the names in
' gsColName. Every routine runs under On Error Resume Next, so a failing statement is skipped, and
' the readers return Err.Number. The name lists returned by the Get routines match the sheet names
' that the readers compare and open.
Option Strict Off
Option Explicit On
Public Class ReportExporter

    Sub GetFileNames(ByRef sFileNames() As String)

        '    [機能]  ファイル選択ダイアログの一覧に表示する名称を返す
        '    [引数]
        '               sFileNames   ファイル選択ダイアログの一覧に表示する名称

        On Error Resume Next

        ' ReDim throws away whatever the caller passed in and leaves exactly three entries, the
        ' first one empty.
        ReDim sFileNames(2)
        sFileNames(0) = ""
        sFileNames(1) = "(設計図書)"
        sFileNames(2) = "(見積参考資料)"

    End Sub

    Sub GetSheetNames(ByRef sSheetNames() As String)

        '    [機能]  Excelファイル内の読込み対象となるシート名を返す
        '    [引数]
        '               sSheetNames   シート名

        On Error Resume Next

        ' These names must stay identical to the strings compared in XlsToMdb and opened in each
        ' reader.
        ReDim sSheetNames(1)
        sSheetNames(0) = "工事内訳表"
        sSheetNames(1) = "施工代価表"

    End Sub

    Sub GetDocumentNames(ByRef sDocumentNames(,) As String)

        '    [機能]  ファイル選択ダイアログの一覧に表示する 施工の図面表を選択した場合の名称を返す

        On Error Resume Next

        ' The array is not resized here, so the caller must pass one of at least 2 by 7; an
        ' assignment out of range is skipped silently under On Error Resume Next.
        sDocumentNames(0, 4) = "工事内訳表"
        sDocumentNames(0, 6) = "施工代価表"
        sDocumentNames(1, 6) = "施工 第,号表"

    End Sub

    Function XlsToMdbInitType() As Integer

        '    [機能]  MDBの初期化後に行う処理を記述
        '    [引数]  なし
        '    [戻値]  0:正常終了

        On Error Resume Next

        ' Writes one marker row whose numbering fields are -1, a value that XlsToMdbDaika never
        ' writes: its LineNo starts at 0 and its ReportNo and PageNo start at 1. The return value
        ' is never assigned, so the function returns 0.
        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", genumReport.eDaika1)
        Database.AddData("ReportNo", -1)
        Database.AddData("LineNo", -1)
        Database.AddData("PageNo", -1)
        Database.AddData("Level3", "UserCodeFormat")
        Database.AddData("hName", "施工 第,号表")
        Database.AddUpdate()

    End Function

    Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String) As Integer

        '    [機能]  指定されたシートのExcelデータから各種データを読み取り、MDBに書込む
        '    [引数]  xlsBook     EXCELファイルのブック
        '            sSheetName  読込むシート
        '    [戻値]  0:正常終了

        On Error Resume Next

        Dim lRetc As Integer

        ' A sheet name matching neither branch leaves lRetc at 0, so it is reported as success
        ' with nothing read.
        If sSheetName = "工事内訳表" Then
            lRetc = XlsToMdbUtiwake(xlsBook, "工事内訳表を読込中...", "3/4", 10, 50)
        ElseIf sSheetName = "施工代価表" Then
            lRetc = XlsToMdbDaika(xlsBook, "施工代価表を読込中...", "3/4", 50, 90)
        End If

        XlsToMdb = lRetc

        If Err.Number <> 0 Then ShowError()

    End Function

    ''' <summary>
    ''' Reads 4-row records from row 3: item levels in columns 1-4, a work-type code in column 8,
    ''' name and specs in column 8 of rows +1 to +3, and quantity, unit and drawing reference in row
    ''' +3.
    ''' </summary>
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1.C1Excel.C1XLBook, _
                                     ByVal sMsg1 As String, _
                                     ByVal sMsg2 As String, _
                                     ByVal lMsgStart As Integer, _
                                     ByVal lMsgEnd As Integer) As Integer


        On Error Resume Next

        Dim lColIndex As genumCol       'プロパティループカウンタ
        Dim lInnerIndex As Integer      'ループカウンタ
        Dim lColSeq As Integer          '列項目索引
        Dim lLineNo As Integer          '行番号
        Dim lPageNo As Integer          'ページ番号
        Dim lRow As Integer             'エクセルワークの行
        Dim lRowCount As Integer        '最終行までの行数
        Dim sTmp As String
        Dim sCols(40) As String         '１行(１レコード分)の全項目
        Dim xlsSheet As C1.C1Excel.XLSheet

        '状況表示など
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets("工事内訳表")

        With xlsSheet

            lRowCount = .Rows.Count
            lPageNo = 1                         'ページ番号初期値
            lLineNo = 1                         '行番号初期値

            lRow = 3

            ' The loop also stops early at the "直接工事費" total row in column 0.
            Do Until lRow >= lRowCount - 1

                '直接工事費までくれば終了
                If .Item(lRow, 0).Text = "直接工事費" Then Exit Do

                '変数クリア
                System.Array.Clear(sCols, 0, sCols.Length)
                ' Numeric slots default to "0" so that empty cells are written as zero rather than
                ' as empty text.
                sCols(18) = "0"              '工程調整率
                sCols(19) = "0"              '工種サイクルフラグ
                sCols(27) = "0"              '数量
                sCols(28) = "0"              '見積数量
                sCols(29) = "0"              '刃先
                sCols(30) = "0"              '数量
                sCols(31) = "0"              '単価
                sCols(32) = "0"              '金額
                sCols(33) = "0"              '施工番号
                sCols(34) = "0"              '作成区分

                ' lColSeq records the record's level: 0-3 is the right-most filled item column, 4
                ' means a work-type code was found, and -1 means nothing was found. Only 0-4 is
                ' written later.
                lColSeq = -1

                '項目列（左４項目はプロパティ用離れ）
                For lInnerIndex = 0 To 3
                    sCols(20 + lInnerIndex) = .Item(lRow, lInnerIndex + 1).Text
                    ' The last non-empty column wins: text in columns 1 and 3 gives lColSeq = 2.
                    If Len(sCols(20 + lInnerIndex)) > 0 Then lColSeq = lInnerIndex
                Next

                '項目列にデータがあったら工種コード等は無いものとする
                If Len(.Item(lRow, 7).Text) Then lColSeq = -1

                '項目に工種コードが書いてあれば読込む
                sCols(24) = .Item(lRow, 8).Text
                ' A code in column 8 sets level 4 even after column 7 text has cleared the level
                ' to -1.
                If Len(sCols(24)) > 0 Then lColSeq = 4

                '名称、仕様１，２（縦に並んで入力される）
                sCols(25) = DeleteDoubleSpace(.Item(lRow + 1, 8).Text)
                ' Rows +1 and +2 are joined with CRLF. Row +3 gets CRLF only if no break exists
                ' yet, otherwise a space, so "A","B","C" becomes "A" CRLF "B C" and the name holds
                ' at most one line break.
                If Len(.Item(lRow + 2, 8).Text) > 0 Then
                    If Len(sCols(25)) = 0 Then
                        sCols(25) = .Item(lRow + 2, 8).Text
                    Else
                        sCols(25) = sCols(25) & Chr(13) & Chr(10) & .Item(lRow + 2, 8).Text
                    End If
                End If

                If Len(.Item(lRow + 3, 8).Text) > 0 Then
                    If Len(sCols(25)) = 0 Then
                        sCols(25) = .Item(lRow + 3, 8).Text
                    ElseIf InStr(sCols(25), vbCrLf) = 0 Then
                        sCols(25) = sCols(25) & Chr(13) & Chr(10) & .Item(lRow + 3, 8).Text
                    Else
                        sCols(25) = sCols(25) & " " & .Item(lRow + 3, 8).Text
                    End If
                End If

                '何も無い
                If lColSeq < 4 And Len(sCols(25)) > 0 Then
                    ' A record without a code has its name folded onto its item column with breaks
                    ' flattened, e.g. item "土工" with name "掘削" becomes "土工 掘削". A record left at
                    ' -1 is dropped by the level check before writing.
                    sCols(20 + lColSeq) = sCols(20 + lColSeq) & " " & Replace(sCols(25), Chr(13) & Chr(10), " ")
                    sCols(25) = ""
                End If

                '単位係数が無い
                If lColSeq < 4 Then
                    '数量は１
                    sCols(26) = "式"
                    ' Records without a code are written as a lump sum: unit "式", quantity 1.
                    sCols(27) = "1"
                Else
                    '単位コード
                    sCols(26) = DeleteDoubleSpace(.Item(lRow + 3, 19).Text)
                    ' The full-width space stands in for an empty unit. The unit slot is written
                    ' without Trim or DeleteDoubleSpace.
                    If Len(sCols(26)) = 0 Then sCols(26) = "　"

                    '数量（見積数量は１とする）
                    sCols(27) = GetNumericString(.Item(lRow + 3, 18).Text)
                    If Not IsNumeric(sCols(27)) Then sCols(27) = "0"
                End If

                '施工図
                sTmp = .Item(lRow + 3, 23).Text
                ' The pattern needs text starting with "施工" and ending in a digit followed by
                ' "号表". Hyphens are removed before the number is extracted, so "施工第1-2号表" becomes
                ' "施工第12号表".
                If sTmp Like "施工*#号表" Then
                    sTmp = Replace(sTmp, "-", "")
                    sTmp = GetNumInText(sTmp)
                Else
                    sTmp = ""
                End If

                If IsNumeric(sTmp) Then
                    sCols(33) = sTmp
                    ' Option Strict Off turns the integer 6 into the string "6".
                    sCols(34) = 6

                Else
                    ' The name keeps its line break only when a drawing number was found;
                    ' otherwise the break becomes a full-width space.
                    sCols(25) = Replace(sCols(25), vbCrLf, "　")

                End If

                '行確定
                If lColSeq >= 0 And lColSeq <= 4 Then

                    '工事内訳出力
                    Database.AddNew("PdfStreamHead")
                    Database.AddData("ReportId", genumReport.eUtiwake)
                    ' Every record from this sheet goes into report 1; pages and lines come from
                    ' the sheet position.
                    Database.AddData("ReportNo", 1)
                    Database.AddData("LineNo", lLineNo)
                    Database.AddData("PageNo", lPageNo)

                    ' sCols is indexed by the enum value itself, so every value from eMusi to
                    ' eLast must lie within 0..40.
                    For lColIndex = genumCol.eMusi To genumCol.eLast
                        If lColIndex = genumCol.eUnit Then
                            Database.AddData(gsColName(lColIndex), sCols(lColIndex))
                        Else
                            Database.AddData(gsColName(lColIndex), DeleteDoubleSpace(Trim(sCols(lColIndex))))
                        End If
                    Next

                    Database.AddUpdate()

                End If

                ' LineNo advances for every 4-row block, written or not, so skipped blocks leave
                ' gaps in the numbering.
                lLineNo = lLineNo + 1
                lRow = lRow + 4

                '４０行で改ページ
                If (lRow + 1) Mod 40 = 0 Then

                    lPageNo = lPageNo + 1
                    lRow = lRow + 4

                    ' Maps the fraction of rows read into lMsgStart..lMsgEnd: row 43 of 430 in
                    ' 10..50 gives Int(0.1×40)+10 = 14. Progress is only updated at page breaks.
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRowCount * (lMsgEnd - lMsgStart)) + lMsgStart)

                End If
            Loop
        End With

        xlsSheet = Nothing

        ' Returns the most recent error skipped under On Error Resume Next, or 0.
        XlsToMdbUtiwake = Err.Number

        If Err.Number <> 0 Then ShowError()

    End Function

    ''' <summary>
    ''' Reads 40-row pages. Each page starts with a 3-row header for a drawing, followed by 3-row
    ''' detail records. A "＊＊" marker sends the reader to the next page.
    ''' </summary>
    Private Function XlsToMdbDaika(ByRef xlsBook As C1.C1Excel.C1XLBook, _
                                   ByVal sMsg1 As String, _
                                   ByVal sMsg2 As String, _
                                   ByVal lMsgStart As Integer, _
                                   ByVal lMsgEnd As Integer) As Integer

        On Error Resume Next

        Dim lColIndex As genumCol       'プロパティループカウンタ
        Dim lLineNo As Integer          '行番号
        Dim lPageNo As Integer          'ページ番号
        Dim lReportNo As Integer        '報告書番号
        Dim lRow As Integer             'エクセルワークの行
        Dim lRowCount As Integer        '最終行までの行数
        Dim sTmp As String
        Dim sLastCode As String
        Dim sCols(40) As String         '１行(１レコード分)の全項目
        Dim xlsSheet As C1.C1Excel.XLSheet

        '状況表示など
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        xlsSheet = xlsBook.Sheets("施工代価表")

        With xlsSheet

            lRowCount = .Rows.Count
            ' Starts at 0 because the page number is increased before the first header is written.
            lPageNo = 0                         'ページ番号初期値
            lLineNo = 1                         '行番号初期値
            lRow = 0
            sLastCode = ""
            lReportNo = 0

            Do Until lRow >= lRowCount - 1

                sTmp = .Item(lRow + 1, 0).Text
                If Left(sTmp, 2) = "＊＊" Then
                    ' Jumps to the first row of the next 40-row page: lRow 15 gives
                    ' Int(16/40)×40+40 = 40.
                    lRow = Int((lRow + 1) / 40) * 40 + 41 - 1
                    If lRow >= lRowCount Then Exit Do
                End If

                ' Only the first row of a page is read as a header, and its detail parsing then
                ' continues in the same pass.
                If lRow Mod 40 = 0 Then
                    '状況表示など
                    gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lRowCount * (lMsgEnd - lMsgStart)) + lMsgStart)
                    '変数クリア
                    System.Array.Clear(sCols, 0, sCols.Length)
                    sCols(18) = "0"              '工程調整率
                    sCols(19) = "0"              '工種サイクルフラグ
                    sCols(27) = "0"              '数量
                    sCols(28) = "0"              '見積数量
                    sCols(29) = "0"              '刃先
                    sCols(30) = "0"              '数量
                    sCols(31) = "0"              '単価
                    sCols(32) = "0"              '金額
                    sCols(33) = "0"              '施工番号
                    ' Header rows are always marked 6, unlike detail rows, which get 6 only when
                    ' they carry a drawing number.
                    sCols(34) = 6                '作成区分

                    sCols(24) = .Item(lRow, 0).Text
                    sCols(25) = DeleteDoubleSpace(.Item(lRow + 1, 0).Text)
                    If Len(.Item(lRow + 1, 18).Text) > 0 Then
                        If Len(sCols(25)) = 0 Then
                            sCols(25) = .Item(lRow + 1, 18).Text
                        Else
                            sCols(25) = sCols(25) & Chr(13) & Chr(10) & .Item(lRow + 1, 18).Text
                        End If
                    End If
                    If Len(.Item(lRow + 1, 25).Text) > 0 Then
                        If Len(sCols(25)) = 0 Then
                            sCols(25) = .Item(lRow + 1, 25).Text
                        ElseIf InStr(sCols(25), vbCrLf) = 0 Then
                            sCols(25) = sCols(25) & Chr(13) & Chr(10) & .Item(lRow + 1, 25).Text
                        Else
                            sCols(25) = sCols(25) & " " & .Item(lRow + 1, 25).Text
                        End If
                    End If
                    '施工図
                    sTmp = ""
                    sTmp = .Item(lRow, 22).Text
                    ' When the pattern does not match, sTmp keeps the raw cell text, so a plain
                    ' number in that cell is also taken as the drawing number.
                    If sTmp Like "施工*#号表" Then
                        sTmp = Replace(sTmp, "-", "")
                        sTmp = GetNumInText(sTmp)
                    End If
                    If IsNumeric(sTmp) Then
                        sCols(33) = sTmp
                    End If
                    ' The header quantity is taken raw rather than through GetNumericString.
                    sCols(27) = .Item(lRow + 1, 30).Text
                    If Not IsNumeric(sCols(27)) Then sCols(27) = "0"
                    sCols(26) = .Item(lRow + 1, 35).Text
                    If Len(sCols(26)) = 0 Then sCols(26) = "　"

                    ' sLastCode starts empty and sCols(33) is at least "0", so the first page always
                    ' writes a header. Later pages with the same drawing number continue the same
                    ' report and only advance the page number.
                    If sLastCode = sCols(33) Then
                        lPageNo = lPageNo + 1  'ページ番号
                    Else
                        lPageNo = lPageNo + 1  'ページ番号
                        lReportNo = lReportNo + 1 '報告書番号
                        ' A new report's header row has LineNo 0, and its details count from 1.
                        lLineNo = 1           '行番号初期化

                        Database.AddNew("PdfStreamHead")
                        Database.AddData("ReportId", genumReport.eDaika1)
                        Database.AddData("ReportNo", lReportNo)
                        Database.AddData("LineNo", 0)
                        Database.AddData("PageNo", lPageNo)

                        For lColIndex = genumCol.eMusi To genumCol.eLast
                            If lColIndex = genumCol.eUnit Then
                                Database.AddData(gsColName(lColIndex), sCols(lColIndex))
                            Else
                                Database.AddData(gsColName(lColIndex), DeleteDoubleSpace(Trim(sCols(lColIndex))))
                            End If
                        Next

                        Database.AddUpdate()

                        sLastCode = sCols(33)
                    End If

                    ' Skips the 3 header rows, so the detail record below is read starting at row
                    ' 3 of the page.
                    lRow = lRow + 3
                End If

                '変数クリア
                System.Array.Clear(sCols, 0, sCols.Length)
                sCols(18) = "0"              '工程調整率
                sCols(19) = "0"              '工種サイクルフラグ
                sCols(27) = "0"              '数量
                sCols(28) = "0"              '見積数量
                sCols(29) = "0"              '刃先
                sCols(30) = "0"              '数量
                sCols(31) = "0"              '単価
                sCols(32) = "0"              '金額
                sCols(33) = "0"              '施工番号
                sCols(34) = "0"              '作成区分

                ' Detail layout: code in row 0 column 0, name in rows +1 and +2 of column 1, unit
                ' and quantity in row +1, drawing reference in row 0 column 29, drawing number in
                ' row +2 column 23.
                sCols(24) = .Item(lRow, 0).Text
                sCols(25) = DeleteDoubleSpace(.Item(lRow + 1, 1).Text)
                If Len(.Item(lRow + 2, 1).Text) > 0 Then
                    If Len(sCols(25)) = 0 Then
                        sCols(25) = .Item(lRow + 2, 1).Text
                    Else
                        sCols(25) = sCols(25) & Chr(13) & Chr(10) & .Item(lRow + 2, 1).Text
                    End If
                End If

                '単位コード
                sCols(26) = DeleteDoubleSpace(.Item(lRow + 1, 19).Text)
                If Len(sCols(26)) = 0 Then sCols(26) = "　"

                '数量（見積数量は１とする）
                sCols(27) = GetNumericString(.Item(lRow + 1, 18).Text)
                If Not IsNumeric(sCols(27)) Then sCols(27) = "0"

                '施工図
                sTmp = .Item(lRow, 29).Text
                If sTmp Like "施工*#号表" Then
                    sTmp = Replace(sTmp, "-", "")
                    sTmp = GetNumInText(sTmp)
                Else
                    sTmp = ""
                End If

                If IsNumeric(sTmp) Then
                    sCols(33) = sTmp
                    sCols(34) = 6

                Else
                    ' Here the break becomes a half-width space, unlike the full-width space used
                    ' for 工事内訳表.
                    sCols(25) = Replace(sCols(25), vbCrLf, " ")

                End If

                '図面番号
                sCols(35) = .Item(lRow + 2, 23).Text

                '行確定
                If Len(sCols(24)) > 0 Then

                    Database.AddNew("PdfStreamHead")
                    Database.AddData("ReportId", genumReport.eDaika1)
                    Database.AddData("ReportNo", lReportNo)
                    Database.AddData("LineNo", lLineNo)
                    Database.AddData("PageNo", lPageNo)

                    For lColIndex = genumCol.eMusi To genumCol.eLast
                        If lColIndex = genumCol.eUnit Then
                            Database.AddData(gsColName(lColIndex), sCols(lColIndex))
                        Else
                            Database.AddData(gsColName(lColIndex), DeleteDoubleSpace(Trim(sCols(lColIndex))))
                        End If
                    Next

                    Database.AddUpdate()

                End If
                lLineNo = lLineNo + 1
                lRow = lRow + 3

                '４０行で改ページ
                If (lRow + 1) Mod 40 = 0 Then
                    lRow = lRow + 1
                End If

            Loop

        End With

        xlsSheet = Nothing

        ' Returns the most recent error skipped under On Error Resume Next, or 0.
        XlsToMdbDaika = Err.Number

        If Err.Number <> 0 Then ShowError()

    End Function

End Class
