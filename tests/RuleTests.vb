''' <summary>The rules the conversions rest on: continuation pages, code packing, paths and ids.</summary>
Public Class RuleTests
    Inherits ConversionTest

    <Fact>
    Public Sub UnknownFormatIdReturns999AndWritesNothing()
        ' An unknown id gives 999, and the work database then holds no rows.
        Assert.Equal(999, Convert(ConverterTests.BreakdownBook(), "breakdown.xlsx", "9020009"))
        Assert.Empty(Rows())
    End Sub

    <Fact>
    Public Sub ItemPagesKeepTheirNumberUntilTheItemCodeChanges()
        Dim book As New Book
        Dim cell = book.AddSheet("Ａ代価表")
        ' The pages start 42 rows apart. The first two share the code Ａ0001-0002, and the third
        ' changes it to Ａ0001-0003.
        For Each page In {New With {.Row = 0, .Code = "Ａ0001-0002", .Line = "型枠"}, New With {.Row = 42, .Code = "Ａ0001-0002", .Line = "鉄筋"}, New With {.Row = 84, .Code = "Ａ0001-0003", .Line = "砕石"}}
            cell(page.Row + 1, 0, page.Code) : cell(page.Row + 2, 0, "基礎工") : cell(page.Row + 2, 6, "1 式")
            cell(page.Row + 6, 0, page.Line)
            cell(page.Row + 9, 0, "        計")
        Next

        Assert.Equal(0, Convert(book, "items.xlsx", "9082191"))

        Assert.Equal({"5/1/0/0|1002", "5/1/1/0|型枠", "5/1/2/0|鉄筋", "5/2/0/0|1003", "5/2/1/0|砕石"},
                     Rows().Select(Function(r) Key(r) & "|" & If(r("LineNo") = 0, r("UserCode"), r("hName"))))
    End Sub

    <Fact>
    Public Sub PageWithoutCodeContinuesTheLastBreakdown()
        Dim book As New Book
        Dim cell = book.AddSheet("金抜設計書")
        ' The code and title are on page 1. The line at row 135 lies on a later page that has no
        ' code.
        cell(88, 2, "第1号内訳書") : cell(87, 16, "仮設工事")
        cell(92, 1, "足場")
        cell(135, 1, "養生")

        Assert.Equal(0, Convert(book, "continued.xlsx", "9270009"))

        Assert.Equal({"5/1/0/1|仮設工事", "5/1/1/1|足場", "5/1/10/2|養生"}, Rows().Select(Function(r) Key(r) & "|" & r("hName")))
    End Sub

    <Fact>
    Public Sub CodesPackAsNumbersAndPointAtTheirReport()
        Dim book As New Book
        Dim cell = book.AddSheet("本工事費内訳書")
        ' The expected values show the packing: Ｂ12 → 12000, Ｃ0003-0001 → 3001 and J0002-0001 →
        ' 2001, so the first part is multiplied by 1000 and the second is added. Each prefix also
        ' gives its own UserCodeReport.
        cell(4, 0, "根切り") : cell(5, 5, "Ｂ12号")
        cell(7, 0, "埋戻し") : cell(8, 5, "Ｃ0003-0001号")
        cell(10, 0, "運搬") : cell(11, 5, "J0002-0001号")
        cell(13, 0, "直接工事費計")

        Assert.Equal(0, Convert(book, "codes.xlsx", "9082191"))

        Assert.Equal({"12000|6", "3001|7", "2001|10"}, Rows().Select(Function(r) r("UserCode") & "|" & r("UserCodeReport")))
    End Sub

    <Fact>
    Public Sub BookWithOverlongPathIsReadFromACopy()
        ' Two nested 120-character folders push the path past 259 characters.
        Dim sFolder As String = IO.Path.Combine(Folder, New String("d"c, 120), New String("e"c, 120))
        IO.Directory.CreateDirectory(sFolder)
        Dim sPath As String = IO.Path.Combine(sFolder, "breakdown.xlsx")
        ConverterTests.BreakdownBook().Save(sPath)
        Assert.True(sPath.Length > 259)

        ' XlsToMdb is called directly so that the long path reaches it unchanged.
        Assert.Equal(0, Reporter.XlsToMdb(sPath, WorkDb, "9440002", 0, Nothing))

        Assert.Equal(7, Rows().Length)
    End Sub

    <Fact>
    Public Sub CsvRecordsBecomeRowsWithQuotedFields()
        ' The second record quotes fields that contain commas, and the quantity "1,200" carries a
        ' thousands separator.
        Dim sPath As String = IO.Path.Combine(Folder, "rows.csv")
        IO.File.WriteAllText(sPath, "4,1,1,1,0,0,建築工事,,,,,,式,1,0,0,0,0,0,0,0," & vbCrLf &
                                    "4,1,2,1,0,0,,,,,""足場, 枠組"",H=10m,m2,""1,200"",0,0,0,0,0,1,6,備考" & vbCrLf &
                                    "6,1,0,2,0,0,,,,,足場,,m2,1200,0,0,0,0,0,1,6," & vbCrLf)
        Dim percents As New List(Of Integer)
        ' The handler's parameters are ByRef to match the event's signature. Only the percentage
        ' is collected.
        AddHandler Reporter.Progress, Sub(ByRef sProc As String, ByRef sMsg As String, ByRef lPer As Integer) percents.Add(lPer)

        Assert.Equal(0, Reporter.CsvToMdb(sPath, WorkDb, "1010013", 0, Nothing))

        ' The quoted comma stays inside hName, "1,200" becomes 1200, and the empty trailing field
        ' gives empty Remarks.
        Assert.Equal({"4/1/1/1|建築工事||式|1|0|0|",
                      "4/1/2/1||足場, 枠組|m2|1200|1|6|備考",
                      "6/1/0/2||足場|m2|1200|1|6|"},
                     Rows().Select(Function(r) Shown(r, "Level0", "hName", "Unit", "Quantity", "UserCode", "UserCodeReport", "Remarks")))
        ' The last progress report must be 100.
        Assert.Equal(100, percents.Last())

        ' A quote inside an unquoted field makes the file unreadable, so the conversion returns a
        ' nonzero code.
        IO.File.WriteAllText(sPath, "4,1,1,1,0,0,建築工事,,,,,,式,1,0,0,0,0,0,0,0," & vbCrLf & "4,1,2,1,0,0,""足場""枠組,,,,,,式,1,0,0,0,0,0,0,0," & vbCrLf)
        Assert.NotEqual(0, Reporter.CsvToMdb(sPath, WorkDb, "1010013", 0, Nothing))
    End Sub
End Class
