''' <summary>One conversion a layout, through ProgressReporter.XlsToMdb on a book built for it.</summary>
Public Class ConverterTests
    Inherits ConversionTest

    ''' <summary>
    ''' These are ten of the twenty-two value columns (gsColName 18 to 39), in the order of the
    ''' "|"-separated fields of the expected rows. CycleFlag and BodyDelimiter are read separately
    ''' where a test checks them.
    ''' </summary>
    Private Shared ReadOnly Columns() As String = {"Level0", "Level1", "Level2", "Level3", "hName", "Spec", "Unit", "Quantity", "UserCode", "UserCodeReport"}

    ''' <summary>
    ''' Assert.Equal on the whole array fails on any extra, missing or reordered row as well as on a
    ''' changed field.
    ''' </summary>
    Private Function Written() As String()
        Return Rows().Select(Function(r) Shown(r, Columns)).ToArray()
    End Function

    ''' <summary>9082191: a 本工事費内訳書 sheet indented by levels and an Ａ代価 sheet of item pages.</summary>
    Friend Shared Function IndentedBook() As Book
        Dim book As New Book
        Dim cell = book.AddSheet("本工事費内訳書")
        cell(4, 0, "建築工事") : cell(5, 2, "式")
        cell(7, 0, "  躯体工事") : cell(8, 2, "式")
        cell(10, 0, "    土工事") : cell(11, 2, "式")
        ' The item row is expected with hName 根切り, Spec 機械掘削 and quantity 1250.5 without its
        ' comma. Its code Ｂ0012-0003号 is expected as UserCode 12003 with UserCodeReport 6
        ' (eDaika1), and 備考 appears in no compared field.
        cell(13, 0, "      根切り") : cell(14, 0, "機械掘削") : cell(14, 1, "1,250.5") : cell(14, 2, "m3") : cell(14, 5, "Ｂ0012-0003号") : cell(13, 6, "備考")
        cell(16, 0, "直接工事費計")
        cell = book.AddSheet("Ａ代価表")
        ' Code Ａ0001-0002 is expected as UserCode 1002 with UserCodeReport 5. The text 10 m2
        ' splits into Quantity 10 and Unit m2 on the page's header row.
        cell(1, 0, "Ａ0001-0002") : cell(2, 0, "基礎工") : cell(2, 6, "10 m2")
        cell(6, 0, "型枠") : cell(7, 0, "普通合板") : cell(7, 1, "25") : cell(7, 2, "m2") : cell(7, 5, "Ｃ0003-0001号")
        cell(9, 0, "        計")
        Return book
    End Function

    <Fact>
    Public Sub ExcelToMdbImporterReadsIndentedBreakdownAndItemPages()
        ' CsvToMdb returns Err.Number, so 0 is the result when nothing raised an error.
        Assert.Equal(0, Convert(IndentedBook(), "indented.xlsx", "9082191"))

        ' Each field starts with ReportId/ReportNo/LineNo/PageNo, then the Columns values. Indents
        ' of 0, 2 and 4 spaces land in Level0 to Level2 with PageNo 0, and the 6-space 根切り becomes
        ' the item's hName. The item page lines take the title 基礎工 as Level3, as
        ' SetMdbStreamHeadUpperStand would set it.
        Assert.Equal({"4/1/1/0|建築工事||||||式|0|0|0",
                      "4/1/2/0||躯体工事|||||式|0|0|0",
                      "4/1/3/0|||土工事||||式|0|0|0",
                      "4/1/4/0|||||根切り|機械掘削|m3|1250.5|12003|6",
                      "5/1/0/1|||||基礎工||m2|10|1002|5",
                      "5/1/1/1||||基礎工|型枠|普通合板|m2|25|3001|7"}, Written())
        ' BodyDelimiter is not among SaveDBLineData's columns. Only the first breakdown row is
        ' expected to hold 1; the second stays NULL, which Convert.ToString turns into "".
        Assert.Equal({"1", ""}, Rows("ReportId=4 AND LineNo<3").Select(Function(r) System.Convert.ToString(r("BodyDelimiter"))))
    End Sub

    ''' <summary>9270009: 43-row pages of a 金抜設計書 sheet from row 86: summary, breakdown, price table.</summary>
    Friend Shared Function PricedDesignBook() As Book
        Dim book As New Book
        Dim cell = book.AddSheet("金抜設計書")
        cell(92, 0, "建築工事")
        ' Pages of 43 rows start at row 86, so rows 99, 131 and 174 fall on pages 1, 2 and 3. The
        ' reference 第1号内訳書 is expected as UserCode 1 with UserCodeReport 5.
        cell(96, 1, "仮設工事") : cell(99, 28, "式") : cell(99, 22, "1") : cell(99, 51, "第1号内訳書")
        cell(100, 0, "＊直接工事費＊")
        ' The page's number and title become header row 5/1/0/2, which repeats the hName and code
        ' of the summary line that referred to it.
        cell(131, 2, "第1号内訳書") : cell(130, 16, "仮設工事")
        cell(135, 1, "足場") : cell(136, 2, "枠組") : cell(138, 28, "m2") : cell(138, 22, "120") : cell(138, 51, "第2号代価表")
        cell(141, 6, "＊＊計＊＊")
        cell(174, 2, "第2号代価表") : cell(173, 15, "足場")
        cell(178, 1, "鋼製足場") : cell(179, 25, "m2") : cell(179, 19, "120")
        ' The 合計 row repeats quantity and unit but is expected to add no row.
        cell(182, 1, "＊＊＊合計＊＊＊") : cell(182, 19, "120") : cell(182, 25, "m2")
        Return book
    End Function

    <Fact>
    Public Sub ExcelDbImporterReadsSummaryBreakdownAndPriceTablePages()
        Assert.Equal(0, Convert(PricedDesignBook(), "priced.xlsx", "9270009"))

        ' Here 建築工事 lands in Level3 of the first summary row, and a 式 quantity is 1, unlike
        ' IndentedBook's 0.
        Assert.Equal({"4/1/1/1||||建築工事|||式|1|0|0",
                      "4/1/2/1|||||仮設工事||式|1|1|5",
                      "5/1/0/2|||||仮設工事||式|1|1|5",
                      "5/1/1/2|||||足場|枠組|m2|120|2|6",
                      "6/1/0/3|||||足場||m2|120|2|6",
                      "6/1/1/3|||||鋼製足場||m2|120|0|0"}, Written())
    End Sub

    ''' <summary>9271401: sheets 経費計算, 内訳書 and a 代価表 sheet, in 42-row pages.</summary>
    Friend Shared Function ExpenseBook() As Book
        Dim book As New Book
        Dim cell = book.AddSheet("経費計算")
        cell(3, 1, "工事原価")
        ' 直  接  工  事  費 is expected as 直接工事費 with every inner space gone, whereas
        ' DeleteDoubleSpace alone would keep single ones.
        cell(5, 2, "直  接  工  事  費") : cell(6, 4, "式") : cell(6, 6, "1") : cell(6, 15, "第1号内訳書")
        ' 現場管理費 under the 名称 heading is expected at LineNo 15, PageNo 2. 共通仮設費, with no unit or
        ' quantity, adds no row.
        cell(33, 2, "名      称") : cell(35, 2, "現場管理費") : cell(36, 4, "式") : cell(36, 6, "1")
        cell(37, 2, "共通仮設費")
        cell = book.AddSheet("内訳書")
        cell(0, 3, "1") : cell(2, 1, "仮設工事") : cell(4, 19, "式") : cell(4, 18, "1")
        ' A code split over two cells, A-3-12 and 号代価表, is expected as UserCode 10312 with
        ' UserCodeReport 7. The two spec cells join with a space as 枠組 H=10m.
        cell(7, 3, "足場") : cell(7, 5, "枠組") : cell(8, 5, "H=10m") : cell(8, 8, "m2") : cell(8, 10, "120") : cell(8, 19, "A-3-12") : cell(8, 21, "号代価表")
        ' 第2 with 号内訳書 gives UserCode 2 and UserCodeReport 6, and in this layout the breakdown
        ' itself is written as ReportId 6.
        cell(9, 3, "養生") : cell(10, 8, "式") : cell(10, 10, "1") : cell(10, 19, "第2") : cell(10, 21, "号内訳書")
        cell = book.AddSheet("代価表1")
        cell(0, 8, "代価表") : cell(0, 3, "A-3-12") : cell(1, 1, "足場") : cell(1, 3, "枠組") : cell(4, 19, "m2") : cell(4, 18, "120")
        cell(7, 3, "鋼製足場") : cell(8, 8, ChrW(13221)) : cell(8, 10, "120")
        Return book
    End Function

    <Fact>
    Public Sub SheetConverterReadsExpenseBreakdownAndPriceSheets()
        Assert.Equal(0, Convert(ExpenseBook(), "expense.xlsx", "9271401"))

        Assert.Equal({"4/1/2/1|||||直接工事費||式|1|1|6",
                      "4/1/15/2|||||現場管理費||式|1|0|0",
                      "6/1/0/2|||||仮設工事||式|1|1|6",
                      "6/1/1/2|||||足場|枠組 H=10m|m2|120|10312|7",
                      "6/1/2/2|||||養生||式|1|2|6",
                      "7/1/0/2|||||足場|枠組|m2|120|10312|7",
                      "7/1/1/2|||||鋼製足場||m3|120|0|0"}, Written())
    End Sub

    ''' <summary>9271402: sheets 費目, a 内訳書 and a 代価表 found by their titles.</summary>
    Friend Shared Function TitledBook() As Book
        Dim book As New Book
        Dim cell = book.AddSheet("費目")
        cell(2, 0, "本工事費")
        ' 第 1 号内訳書参照, with its spaces and trailing 参照, is still expected as code 1 with report 6.
        cell(4, 1, "直 接 工 事 費") : cell(5, 3, "式") : cell(5, 5, "1") : cell(5, 12, "第 1 号内訳書参照")
        cell(6, 1, "共通仮設費") : cell(10, 0, "")
        cell = book.AddSheet("内訳")
        cell(1, 9, "内 訳 書") : cell(1, 2, "1") : cell(3, 4, "仮設工事") : cell(4, 22, "式") : cell(4, 21, "1")
        cell(8, 4, "種     別  ･  細     別")
        ' The full-width letters of row 9 pair with the numbers under them and are expected
        ' half-width as H1.5 C2 W3. The quantity 120 stands a row above the unit.
        cell(9, 4, "足場") : cell(9, 8, "Ｈ") : cell(9, 9, "Ｃ") : cell(9, 10, "Ｗ") : cell(10, 8, "1.5") : cell(10, 9, "2") : cell(10, 10, "3")
        ' 第 3-A 号代価表参照 is expected as UserCode 3100 with report 7, and the price sheet's own code
        ' 3-A gives the same 3100 on its header.
        cell(10, 11, "m2") : cell(9, 13, "120") : cell(10, 20, "第 3-A 号代価表参照")
        ' 枠組 in column 8 is expected as the Spec of a second 足場 line, which keeps the previous
        ' hName and takes Level3 仮設工事.
        cell(11, 8, "枠組") : cell(12, 11, "m") : cell(11, 13, "5") : cell(12, 20, "第2号内訳書参照")
        cell = book.AddSheet("代価")
        cell(1, 9, "代価表") : cell(1, 2, "3-A") : cell(2, 4, "足場") : cell(4, 22, "m2") : cell(4, 21, "120")
        ' 鋼製足場 and 賃料 are expected joined as one hName, with the quantity one row above. 諸雑費 adds
        ' no row.
        cell(8, 4, "鋼製足場") : cell(8, 6, "賃料") : cell(8, 11, "m2") : cell(7, 13, "120")
        cell(10, 4, "諸雑費")
        Return book
    End Function

    <Fact>
    Public Sub WorkbookImporterReadsExpenseBreakdownAndPriceSheetsByTitle()
        Assert.Equal(0, Convert(TitledBook(), "titled.xlsx", "9271402"))

        Assert.Equal({"4/1/2/1|||||直接工事費||式|1|1|6",
                      "6/1/0/2|||||仮設工事||式|1|1|6",
                      "6/1/1/2||||仮設工事|足場|H1.5 C2 W3|m2|120|3100|7",
                      "6/1/2/2||||仮設工事|足場|枠組|m|5|2|6",
                      "7/1/0/2|||||足場||m2|120|3100|7",
                      "7/1/1/2||||足場|鋼製足場 賃料||m2|120|0|0"}, Written())
    End Sub

    ''' <summary>9271405: a 金抜設計書 sheet of 43-row pages, numbered levels, then price tables.</summary>
    Friend Shared Function LevelledBook() As Book
        Dim book As New Book
        Dim cell = book.AddSheet("金抜設計書")
        cell(2, 1, "＊＊本工事費＊＊")
        cell(6, 0, "1") : cell(6, 1, "建築工事")
        ' Column 0's number sets the level: 1 is expected as Level0 and 4 as Level3, with ReportNo
        ' 0, while 6 makes an item row. 足場工 is expected with quantity 1, not 10.
        cell(10, 0, "4") : cell(10, 4, "足場工") : cell(13, 22, "10") : cell(12, 56, "(5)")
        ' The two spec rows are expected joined by a line break, shown as \n. The quantity is
        ' expected as 6, the price table's 合計, not the 3 written beside the unit.
        cell(14, 0, "6") : cell(14, 6, "枠組足場") : cell(15, 6, "W600") : cell(16, 6, "H1800") : cell(17, 28, "m2") : cell(17, 22, "3") : cell(17, 51, "第1-2号代価表")
        cell(18, 0, "＊直接工事費＊")
        cell(45, 2, "第1-2号代価表") : cell(44, 15, "枠組足場")
        cell(49, 1, "鋼製枠") : cell(50, 2, "W600") : cell(50, 25, "m2") : cell(50, 19, "6")
        cell(53, 1, "＊＊＊合計＊＊＊") : cell(53, 19, "6") : cell(53, 25, "m2")
        ' This table has no unit or quantity of its own and is expected as 式, quantity 1, code
        ' 1003. Its line at row 125 is expected at LineNo 12 on PageNo 3.
        cell(88, 2, "第1-3号代価表") : cell(87, 15, "養生")
        cell(125, 1, "シート") : cell(126, 25, "m2") : cell(126, 19, "4")
        Return book
    End Function

    <Fact>
    Public Sub EstimateSheetConverterReadsNumberedLevelsAndPriceTables()
        Assert.Equal(0, Convert(LevelledBook(), "levelled.xlsx", "9271405"))

        Assert.Equal({"4/0/1/1|建築工事||||||式|1|0|0",
                      "4/0/2/1||||足場工|||式|1|0|0",
                      "4/0/3/1|||||枠組足場|W600\nH1800|m2|6|1002|6",
                      "6/1/0/2|||||枠組足場|\n|m2|6|1002|6",
                      "6/1/1/2|||||鋼製枠|W600\n|m2|6|0|0",
                      "6/2/0/3|||||養生|\n|式|1|1003|6",
                      "6/2/12/3|||||シート|\n|m2|4|0|0"}, Written())
    End Sub

    ''' <summary>9330001: sheets 工事内訳表 (4-row blocks) and 施工代価表 (40-row pages).</summary>
    Friend Shared Function DrawingBook(ParamArray sPageCodes() As String) As Book
        Dim book As New Book
        Dim cell = book.AddSheet("工事内訳表")
        cell(3, 1, "建築工事")
        ' The stacked texts become hName 足場 and a two-line Spec, and 施工1号表 is expected as UserCode
        ' 1 with UserCodeReport 6.
        cell(7, 8, "足場") : cell(8, 8, "枠組") : cell(9, 8, "H=10m") : cell(10, 19, "m2") : cell(10, 18, "1,200") : cell(10, 23, "施工1号表")
        cell(11, 0, "直接工事費")
        cell = book.AddSheet("施工代価表")
        For n As Integer = 0 To UBound(sPageCodes)
            ' Each 40-row page puts title, code (column 22), quantity (30) and unit (35) at the
            ' same offsets, so one page is built per code given.
            cell(n * 40, 0, "足場") : cell(n * 40 + 1, 0, "枠組") : cell(n * 40, 22, sPageCodes(n)) : cell(n * 40 + 1, 30, "1200") : cell(n * 40 + 1, 35, "m2")
            cell(n * 40 + 3, 0, "鋼製枠") : cell(n * 40 + 4, 1, "W600") : cell(n * 40 + 5, 1, "H1700") : cell(n * 40 + 4, 19, "枚") : cell(n * 40 + 4, 18, "50") : cell(n * 40 + 5, 23, "A-01")
            cell(n * 40 + 7, 0, "＊＊合計＊＊")
        Next
        Return book
    End Function

    <Fact>
    Public Sub ReportExporterReadsBreakdownBlocksAndDrawingPages()
        Assert.Equal(0, Convert(DrawingBook("施工1号表"), "drawing.xlsx", "9330001"))

        ' The price page's spec rows join with a space, the breakdown's with a line break. A-01 on
        ' the line is expected as no code, 0.
        Assert.Equal({"4/1/1/1|建築工事||||||式|1|0|0",
                      "4/1/2/1|||||足場|枠組\nH=10m|m2|1200|1|6",
                      "6/1/0/1|||||足場|枠組|m2|1200|1|6",
                      "6/1/1/1|||||鋼製枠|W600 H1700|枚|50|0|0"}, Written())
    End Sub

    ''' <summary>9440001: an ESTIMA sheet whose filled column gives the level.</summary>
    Friend Shared Function EstimaBook() As Book
        Dim book As New Book
        Dim cell = book.AddSheet("ESTIMA")
        cell(0, 0, "費目・工種・施工名称など")
        cell(1, 1, "建築工事")
        cell(2, 2, "仮設工事")
        ' The column a text stands in gives its level. Column 6 makes an item row, whose line
        ' break splits hName from Spec, and 1,200 is expected as 1200.
        cell(3, 6, "枠組足場" & vbLf & "W600") : cell(3, 7, "1,200") : cell(3, 8, "m2")
        ' 注記 in column 5 adds no expected row, yet the expected LineNo jumps from 3 to 5 after it.
        cell(4, 5, "注記")
        ' 養生 with no quantity or unit is expected with quantity 0 and a full-width space as Unit,
        ' which SaveDBLineData stores untrimmed like every Unit.
        cell(5, 6, "養生")
        cell(6, 0, "直接工事費")
        Return book
    End Function

    <Fact>
    Public Sub EstimateSheetImporterReadsLevelsFromTheFilledColumn()
        Assert.Equal(0, Convert(EstimaBook(), "estima.xlsx", "9440001"))

        Assert.Equal({"4/1/1/1|建築工事||||||式|1|0|0",
                      "4/1/2/1||仮設工事|||||式|1|0|0",
                      "4/1/3/1|||||枠組足場|W600|m2|1200|1|6",
                      "4/1/5/1|||||養生||　|0|2|6"}, Written())
    End Sub

    ''' <summary>9440002: a 内訳書 sheet whose indent and circled number give the level.</summary>
    Friend Shared Function BreakdownBook() As Book
        Dim book As New Book
        Dim cell = book.AddSheet("内訳書")
        cell(0, 1, "工事区分・工種・種別")
        cell(1, 1, "・・・・直接工事費")
        ' Depth and circled number set the level: ・・・・直接工事費 is expected as Level0 with its dots,
        ' and ①, ② and ③ names keep their markers in Level1 to Level3.
        cell(2, 1, "　　　　①土工")
        cell(3, 1, "　　　　　②掘削")
        cell(4, 1, "　　　　　　③機械掘削")
        ' UserCode counts the item rows: 1 here and 2 for 運搬, each with report 6.
        cell(5, 1, "　　　　　　　　バックホウ掘削") : cell(5, 2, "山積0.8m3") : cell(5, 3, "1234.5") : cell(5, 4, "m3")
        cell(6, 1, "メモ")
        cell(7, 1, "・・・間接工事費")
        ' メモ and ・・・間接工事費 add no expected row, and the rows after 【共通仮設費】 are expected on PageNo
        ' 2.
        cell(9, 1, "【共通仮設費】")
        cell(10, 1, "　　　　①運搬費")
        ' The quantity is given as a number, not text, and is expected as 2 all the same.
        cell(11, 1, "　　　　　　　　運搬") : cell(11, 3, 2) : cell(11, 4, "回")
        cell(12, 1, "終")
        Return book
    End Function

    <Fact>
    Public Sub BreakdownSheetImporterReadsLevelsFromIndentAndMarker()
        Assert.Equal(0, Convert(BreakdownBook(), "breakdown.xlsx", "9440002"))

        Assert.Equal({"4/1/1/1|・・・・直接工事費||||||式|1|0|0",
                      "4/1/2/1||①土工|||||式|1|0|0",
                      "4/1/3/1|||②掘削||||式|1|0|0",
                      "4/1/4/1||||③機械掘削|||式|1|0|0",
                      "4/1/5/1|||||バックホウ掘削|山積0.8m3|m3|1234.5|1|6",
                      "4/1/6/2||①運搬費|||||式|1|0|0",
                      "4/1/7/2|||||運搬||回|2|2|6"}, Written())
        ' CycleFlag lies outside Columns; only the sixth row, ①運搬費 after 【共通仮設費】, is expected to
        ' carry 1.
        Assert.Equal({"0", "0", "0", "0", "0", "1", "0"}, Rows().Select(Function(r) System.Convert.ToString(r("CycleFlag"))))
    End Sub
End Class
