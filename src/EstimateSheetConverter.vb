' Converts one estimate sheet, laid out as fixed 43-row pages, into rows for the PdfStreamHead
' report store. XlsToMdb is the entry point. It first runs a breakdown pass, which carries the
' level 1 to 4 headings and a quantity factor down into the level-6 detail lines. It then runs a
' price-table pass, which saves one header and its detail lines for each table. Both passes fill a
' 41-slot string array for each line and hand it to SaveDBLineData. XlsToMdbInitType adds a row
' with ReportNo -1, which the price-table pass's MAX(ReportNo) lookup maps back to zero.
Imports System.Math
Public Class EstimateSheetConverter
    ''' <summary>
    ''' Incremented once for each XlsToMdb call.
    ''' </summary>
    Private mlCalcSheetCount As Integer = 0

    '******************************************************************************
    'Outline:読込対象のファイル名を返す
    'Argument:sFileNames   ･･･ ファイル名
    '******************************************************************************
    Public Sub GetFileNames(ByRef sFileNames() As String)
        On Error Resume Next

        ' Replaces whatever array the caller passed with a one-element array holding an empty
        ' name.
        ReDim sFileNames(0)
        sFileNames(0) = ""
    End Sub

    '******************************************************************************
    'Outline:読込対象のシート名を返す
    'Argument:sSheetNames   ･･･ シート名
    '******************************************************************************
    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        On Error Resume Next

        ' Replaces the caller's array with a one-element array holding the single sheet name to
        ' read.
        ReDim sSheetNames(0)
        sSheetNames(0) = "金抜設計書"
    End Sub
    '******************************************************************************
    'Outline:帳票の見出し名を返す
    'Argument:sDocumentNames   ･･･ 帳票名
    '******************************************************************************
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        ' The caller must pass an array with at least 2 rows and 7 columns. With a smaller array
        ' the out-of-range assignments are silently skipped.
        On Error Resume Next

        '内訳書
        sDocumentNames(0, 4) = "内訳書"

        '代価表
        sDocumentNames(0, 6) = "代価表"

        '代価表２
        sDocumentNames(1, 6) = "第,号代価表"
    End Sub

    '******************************************************************************
    'Outline:PdfStreamHead テーブルにデータを追加する
    'Return:エラー番号
    '******************************************************************************
    Public Function XlsToMdbInitType() As Integer
        On Error Resume Next
        ' Saved with ReportNo, LineNo and PageNo all -1. XlsToMdbDaika turns a maximum ReportNo of
        ' -1 into 0, so the first table read is numbered 1.
        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", genumReport.eDaika1)
        Database.AddData("ReportNo", -1)
        Database.AddData("LineNo", -1)
        Database.AddData("PageNo", -1)
        Database.AddData("Level3", "UserCodeFormat")
        Database.AddData("hName", "第,号代価表")
        Database.AddUpdate()
    End Function

    '******************************************************************************
    'Outline:エクセルシートの内容をデータベースに書き込む
    'Argument:xlsBook   ･･･ エクセルブック
    'Return:エラー番号
    Public Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String) As Integer
        On Error Resume Next
        Dim lMsgStart As Integer
        Dim lMsgEnd As Integer
        Dim lRet As Integer

        '**********************************************************************
        lMsgStart = 0
        lMsgEnd = 100

        ' Counts the sheets converted so far.
        mlCalcSheetCount = mlCalcSheetCount + 1

        ' Both passes use the same 0 to 100 progress range and step label. lRet keeps only the
        ' price-table pass's error number, because the second call overwrites it.
        lRet = XlsToMdbUtiwake(xlsBook, sSheetName, "内訳書を読込中...", "3/4", lMsgStart, lMsgEnd)
        lRet = XlsToMdbDaika(xlsBook, sSheetName, "代価表を読込中...", "3/4", lMsgStart, lMsgEnd)

        XlsToMdb = lRet
        ' Only an error raised in this method itself is still set here, since each pass clears its
        ' own errors before returning.
        If Err.Number <> 0 Then
            ShowError()
            Err.Clear()
        End If
    End Function

    '******************************************************************************
    'Outline:エクセルシートの内容をデータベースに書き込む
    'Argument:xlsBook   ･･･ エクセルブック
    'Return:エラー番号
    '******************************************************************************
    Private Function XlsToMdbUtiwake(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        ' With Resume Next, a failing cell read or database call moves on to the next statement.
        ' Err.Number at the end reports the last error that was not cleared.
        On Error Resume Next

        Dim lRow As Integer
        Dim sWork1 As Decimal
        Dim lWork1 As Integer
        Dim lLineNo As Integer
        Dim lWork3 As Integer
        Dim lIndex As Integer
        Dim lPageNo As Integer
        Dim uHyoshi(40) As String
        Dim vWork1() As String
        Dim sSuryo As Decimal
        Dim sWork2 As String
        Dim lCount As Integer
        Dim sCode As String
        Dim lFindMeisai As Boolean

        '**********************************************************************
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        Dim xlsSheet As C1.C1Excel.XLSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet
            lCount = .Rows.Count

            ' sSuryo is the quantity factor. It starts at 1 and keeps its value across slots and
            ' pages until the next level-4 line changes it.
            lPageNo = 1
            lLineNo = 1
            lRow = 0
            sSuryo = 1
            lFindMeisai = False

            ' Each page spans 43 rows. A page counts as a breakdown page when row lRow+2, column 1
            ' holds one of the two headings.
            For lRow = 0 To lCount Step 43
                If .Item(lRow + 2, 1).Text = "＊＊本工事費＊＊" Or .Item(lRow + 2, 1).Text = "＊＊委託費＊＊" Then
                    ' Slots start 4 rows apart, at lRow+6, lRow+10 and so on up to lRow+38, which
                    ' gives nine lines per page. The three rows below a slot's first row hold its
                    ' extra text and its figures.
                    For lWork1 = lRow + 6 To lRow + 38 Step 4
                        ' The array is cleared and the numeric slots are reset to "0" for each
                        ' line. An empty uHyoshi(26) is what marks a line as not to be saved.
                        Array.Clear(uHyoshi, 0, uHyoshi.Length)
                        uHyoshi(18) = "0"
                        uHyoshi(19) = "0"

                        uHyoshi(26) = ""
                        uHyoshi(27) = "0"
                        uHyoshi(28) = "0"
                        uHyoshi(29) = "0"
                        uHyoshi(30) = "0"
                        uHyoshi(31) = "0"
                        uHyoshi(32) = "0"
                        uHyoshi(33) = "0"
                        uHyoshi(34) = "0"

                        sWork2 = .Item(lWork1, 0).Text

                        ' Reading stops at the direct-cost heading, and the outer loop also ends.
                        ' The exit skips the lLineNo increment for this slot.
                        If sWork2 = "＊直接工事費＊" Or sWork2 = "＊直接委託費＊" Then
                            lFindMeisai = True
                            Exit For
                        End If

                        ' Column 0 holds the line's level number. Text that is not numeric saves
                        ' nothing, but the line still uses up a line number.
                        If IsNumeric(sWork2) Then
                            Select Case ThatsNullNum(sWork2)
                                ' Level 0, and any level not listed here such as 5, leaves the
                                ' unit empty, so nothing is saved.
                                Case 0
                                Case 1
                                    ' The level-n name comes from column n and goes into slot
                                    ' 19+n. It is joined with column 6 of the next two rows. The
                                    ' inner Trim drops a stray space when one of the parts is
                                    ' empty.
                                    uHyoshi(20) = Trim(Trim(.Item(lWork1, 1).Text & " " & .Item(lWork1 + 1, 6).Text) & " " & .Item(lWork1 + 2, 6).Text)
                                    uHyoshi(26) = "式"
                                    uHyoshi(27) = 1
                                    '↓'S13.07.08
                                Case 2
                                    uHyoshi(21) = Trim(Trim(.Item(lWork1, 2).Text & " " & .Item(lWork1 + 1, 6).Text) & " " & .Item(lWork1 + 2, 6).Text)
                                    uHyoshi(26) = "式"
                                    uHyoshi(27) = 1
                                Case 3
                                    uHyoshi(22) = Trim(Trim(.Item(lWork1, 3).Text & " " & .Item(lWork1 + 1, 6).Text) & " " & .Item(lWork1 + 2, 6).Text)
                                    uHyoshi(26) = "式"
                                    uHyoshi(27) = 1
                                Case 4
                                    uHyoshi(23) = Trim(Trim(.Item(lWork1, 4).Text & " " & .Item(lWork1 + 1, 6).Text) & " " & .Item(lWork1 + 2, 6).Text)
                                    uHyoshi(26) = "式"
                                    uHyoshi(27) = 1

                                    ' The factor is the line's quantity divided by the bracketed
                                    ' number two rows down. For example, 10 and "(5)" give 2. A
                                    ' divisor of 0 or 1 leaves the factor equal to the quantity
                                    ' itself, so 10 and "(1)" give 10.
                                    sSuryo = ThatsNullNum(Trim(.Item(lWork1 + 3, 22).Text))
                                    sWork1 = ThatsNullNum(Replace(Replace(Trim(.Item(lWork1 + 2, 56).Text), "(", ""), ")", ""))
                                    If sWork1 <> 0 And sWork1 <> 1 Then
                                        sSuryo = sSuryo / sWork1
                                    End If
                                Case 6
                                    uHyoshi(24) = .Item(lWork1, 6).Text
                                    uHyoshi(25) = .Item(lWork1 + 1, 6).Text & vbCrLf & .Item(lWork1 + 2, 6).Text
                                    uHyoshi(26) = .Item(lWork1 + 3, 28).Text
                                    sWork1 = ThatsNullNum(Trim(.Item(lWork1 + 3, 22).Text))
                                    ' A detail quantity is multiplied by the factor from the most
                                    ' recent level-4 line and rounded to 4 places. For example, 3
                                    ' with a factor of 2 gives 6. A factor of 1 stores the cell
                                    ' value unchanged.
                                    If sSuryo = 1 Then
                                        uHyoshi(27) = sWork1
                                    Else
                                        uHyoshi(27) = Round(CDbl(sWork1 * sSuryo), 4)
                                    End If

                                    sCode = .Item(lWork1 + 3, 51).Text
                                    ' Only a reference cell that contains the table keyword is
                                    ' turned into a numeric code.
                                    If InStr(sCode, "代価表") <> 0 Then
                                        ' Keeps the text between the first character and the first
                                        ' 号. A part after the final hyphen adds its value. Each
                                        ' part one place further left is weighted by a further
                                        ' factor of 1000.
                                        sCode = Mid(sCode, 2, InStr(sCode, "号") - 2)
                                        vWork1 = Split(sCode, "-")
                                        lWork3 = 0
                                        For lIndex = UBound(vWork1) To 0 Step -1
                                            If IsNumeric(vWork1(lIndex)) Then
                                                ' A number adds its own value, and a letter adds its
                                                ' upper-case code minus 65 plus 100, so A gives 100.
                                                ' "1-2" gives 1×1000+2 = 1002, and "3-A" gives
                                                ' 3000+100 = 3100.
                                                lWork3 = lWork3 + ThatsNullNum(vWork1(lIndex)) * (1000 ^ (Abs(lIndex - UBound(vWork1))))
                                            Else
                                                lWork3 = lWork3 + (Asc(UCase(vWork1(lIndex))) - 65 + 100) * (1000 ^ (Abs(lIndex - UBound(vWork1))))
                                            End If
                                        Next
                                        ' Slot 33 holds the referenced table's code. Slot 34 set
                                        ' to 6 marks the line as carrying one, and it stays "0"
                                        ' otherwise.
                                        uHyoshi(33) = lWork3
                                        uHyoshi(34) = 6
                                    End If
                            End Select
                            If Len(uHyoshi(26)) > 0 Then
                                Call SaveDBLineData(genumReport.eUtiwake, 0, lLineNo, lPageNo, uHyoshi)
                            End If
                        End If
                        ' lLineNo is never reset per page, so line numbers run through the whole
                        ' breakdown and include the skipped slots.
                        lLineNo = lLineNo + 1
                    Next
                End If

                ' Once the direct-cost heading has been found, the rest of the sheet is left to
                ' the price-table pass.
                If lFindMeisai = True Then Exit For

                ' The page number advances for every 43-row block, including blocks that are not
                ' breakdown pages.
                lPageNo = lPageNo + 1
                ' Progress is scaled into the message range. For example, lRow 430 of 860 with a
                ' range of 0 to 100 reports 50.
                gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lCount * (lMsgEnd - lMsgStart)) + lMsgStart)

            Next
        End With

        xlsSheet = Nothing

        ' Returns 0 when no uncleared error occurred. ShowError reports any other error before it
        ' is cleared.
        XlsToMdbUtiwake = Err.Number
        If Err.Number <> 0 Then
            ShowError()
            Err.Clear()
        End If
    End Function

    '******************************************************************************
    'Outline:エクセルシートの内容をデータベースに書き込む
    'Argument:xlsBook   ･･･ エクセルブック
    'Return:エラー番号
    '******************************************************************************
    Private Function XlsToMdbDaika(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sSheetName As String, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Integer, ByVal lMsgEnd As Integer) As Integer
        On Error Resume Next

        Dim lRow As Integer
        Dim lWork1 As Integer
        Dim lPageNo As Integer
        Dim lWork3 As Integer
        Dim lIndex As Integer
        Dim lLineNo As Integer
        Dim uHyoshi(40) As String
        Dim vWork1() As String
        Dim lDaikaNo As Integer
        Dim sLastCode As String
        Dim lCount As Integer
        Dim sCode As String
        Dim lFindMeisai As Boolean
        Dim lGougaku As Decimal
        Dim lTankaGougaku As Decimal
        Dim sDaikaTanni As String
        Dim sTankaTanni As String

        '**********************************************************************
        gclsXls.ProgressSub(sMsg1, sMsg2, lMsgStart)

        Dim xlsSheet As C1.C1Excel.XLSheet = xlsBook.Sheets(sSheetName)
        With xlsSheet
            lCount = .Rows.Count

            lPageNo = 1
            lLineNo = 1
            lRow = 0
            sLastCode = ""

            ' Numbering continues after the tables already stored for this report. A maximum of
            ' -1, meaning only the XlsToMdbInitType row exists, restarts the count at 0.
            lDaikaNo = Database.ExecuteScalarNum("SELECT MAX(ReportNo) FROM PdfStreamHead WHERE ReportId=" & genumReport.eDaika1)
            If lDaikaNo = -1 Then lDaikaNo = 0

            lFindMeisai = False

            For lRow = 0 To lCount Step 43
                ' A page is a price-table page when row lRow+2, column 2 contains the table
                ' keyword. That same cell later supplies the table's code.
                If InStr(.Item(lRow + 2, 2).Text, "代価表") <> 0 Then
                    Array.Clear(uHyoshi, 0, uHyoshi.Length)
                    uHyoshi(18) = "0"
                    uHyoshi(19) = "0"

                    uHyoshi(27) = "0"
                    uHyoshi(28) = "0"
                    uHyoshi(29) = "0"
                    uHyoshi(30) = "0"
                    uHyoshi(31) = "0"
                    uHyoshi(32) = "0"
                    uHyoshi(33) = "0"
                    ' The header row always gets 6 in slot 34, unlike the detail rows, which get 6
                    ' only when they reference another table.
                    uHyoshi(34) = 6

                    ' The header's name comes from row lRow+1, column 15. Its specification comes
                    ' from column 33 of rows lRow+1 and lRow+2.
                    uHyoshi(24) = .Item(lRow + 1, 15).Text
                    uHyoshi(25) = .Item(lRow + 1, 33).Text & vbCrLf & .Item(lRow + 2, 33).Text

                    '↓'S13.06.25
                    lGougaku = 0
                    lTankaGougaku = 0
                    sDaikaTanni = ""
                    sTankaTanni = ""

                    ' Rows start 3 rows apart, at lRow+6 up to lRow+39, which gives twelve per
                    ' page. The summary label, amount and unit sit in columns 1, 19 and 25 of the
                    ' second row. The scan stops at the per-unit row.
                    For lWork1 = lRow + 6 To lRow + 39 Step 3
                        If .Item(lWork1 + 1, 1).Text = "＊＊＊合計＊＊＊" Then
                            lGougaku = ThatsNullNum(.Item(lWork1 + 1, 19).Text)
                            sDaikaTanni = .Item(lWork1 + 1, 25).Text
                        ElseIf .Item(lWork1 + 1, 1).Text = "＊＊単位当り＊＊" Then
                            lTankaGougaku = ThatsNullNum(.Item(lWork1 + 1, 19).Text)
                            sTankaTanni = .Item(lWork1 + 1, 25).Text
                            Exit For
                        End If
                    Next
                    ' A nonzero total wins. Failing that, a nonzero per-unit amount is used, and
                    ' otherwise the header gets "式" with a quantity of 1. For example, a total of
                    ' 0 and a per-unit amount of 12.5 store 12.5 with the per-unit unit.
                    If lGougaku <> 0 Then
                        uHyoshi(26) = sDaikaTanni
                        uHyoshi(27) = lGougaku
                    ElseIf (lTankaGougaku <> 0) Then
                        uHyoshi(26) = sTankaTanni
                        uHyoshi(27) = lTankaGougaku
                    Else
                        uHyoshi(26) = "式"
                        uHyoshi(27) = "1"
                    End If
                    sCode = Trim(.Item(lRow + 2, 2).Text)
                    ' Uses the same code encoding as the breakdown pass, so a breakdown line's
                    ' slot 33 matches the header code of the table it references.
                    sCode = Mid(sCode, 2, InStr(sCode, "号") - 2)
                    vWork1 = Split(sCode, "-")
                    lWork3 = 0
                    For lIndex = UBound(vWork1) To 0 Step -1
                        If IsNumeric(vWork1(lIndex)) Then
                            lWork3 = lWork3 + ThatsNullNum(vWork1(lIndex)) * (1000 ^ (Abs(lIndex - UBound(vWork1))))
                        Else
                            lWork3 = lWork3 + (Asc(UCase(vWork1(lIndex))) - 65 + 100) * (1000 ^ (Abs(lIndex - UBound(vWork1))))
                        End If
                    Next
                    uHyoshi(33) = lWork3
                    ' A table that runs onto the next page repeats the same code. Its header is
                    ' not saved again, and lDaikaNo and lLineNo carry on, so the lines join the
                    ' same table.
                    If sLastCode = uHyoshi(33) Then
                        lPageNo = lPageNo + 1
                    Else
                        lPageNo = lPageNo + 1
                        lDaikaNo = lDaikaNo + 1
                        lLineNo = 1

                        Call SaveDBLineData(genumReport.eDaika1, lDaikaNo, 0, lPageNo, uHyoshi)
                        sLastCode = uHyoshi(33)
                    End If
                    For lWork1 = lRow + 6 To lRow + 39 Step 3
                        ' Stopping at the first summary row keeps the total and per-unit rows out
                        ' of the detail lines.
                        If .Item(lWork1 + 1, 1).Text = "＊＊＊合計＊＊＊" OrElse .Item(lWork1 + 1, 1).Text = "＊＊単位当り＊＊" Then Exit For
                        Array.Clear(uHyoshi, 0, uHyoshi.Length)
                        uHyoshi(18) = "0"
                        uHyoshi(19) = "0"

                        uHyoshi(27) = "0"
                        uHyoshi(28) = "0"
                        uHyoshi(29) = "0"
                        uHyoshi(30) = "0"
                        uHyoshi(31) = "0"
                        uHyoshi(32) = "0"
                        uHyoshi(33) = "0"
                        uHyoshi(34) = "0"

                        uHyoshi(24) = .Item(lWork1, 1).Text
                        uHyoshi(25) = .Item(lWork1 + 1, 2).Text & vbCrLf & .Item(lWork1 + 2, 2).Text
                        ' Each detail row's unit comes from column 25 and its quantity from column
                        ' 19 of the second row. The unit is trimmed.
                        uHyoshi(26) = Trim(.Item(lWork1 + 1, 25).Text)
                        '↓'S13.07.08
                        uHyoshi(27) = ThatsNullNum(.Item(lWork1 + 1, 19).Text)
                        '↑
                        sCode = .Item(lWork1, 50).Text
                        ' A detail line that references another table gets that table's code and
                        ' the marker 6, and it stays "0" otherwise.
                        If InStr(sCode, "代価表") <> 0 Then
                            sCode = Mid(sCode, 2, InStr(sCode, "号") - 2)
                            vWork1 = Split(sCode, "-")
                            lWork3 = 0
                            For lIndex = UBound(vWork1) To 0 Step -1
                                If IsNumeric(vWork1(lIndex)) Then
                                    lWork3 = lWork3 + ThatsNullNum(vWork1(lIndex)) * (1000 ^ (Abs(lIndex - UBound(vWork1))))
                                Else
                                    lWork3 = lWork3 + (Asc(UCase(vWork1(lIndex))) - 65 + 100) * (1000 ^ (Abs(lIndex - UBound(vWork1))))
                                End If
                            Next
                            uHyoshi(33) = lWork3
                            uHyoshi(34) = 6
                        End If
                        ' Slot 35 is filled only for price-table detail lines, from column 44 of
                        ' the slot's third row.
                        uHyoshi(35) = .Item(lWork1 + 2, 44).Text
                        ' A row with an empty name is not saved, but it still uses up a line
                        ' number.
                        If uHyoshi(24) <> "" Then
                            Call SaveDBLineData(genumReport.eDaika1, lDaikaNo, lLineNo, lPageNo, uHyoshi)
                        End If
                        lLineNo = lLineNo + 1
                    Next
                End If
                ' Progress is updated for every 43-row block, whether or not it was a price-table
                ' page.
                gclsXls.ProgressSub(sMsg1, sMsg2, Int(lRow / lCount * (lMsgEnd - lMsgStart)) + lMsgStart)
            Next

        End With

        xlsSheet = Nothing

        ' Returns the last uncleared error number, or 0. XlsToMdb passes this value back as its
        ' own result.
        XlsToMdbDaika = Err.Number
        If Err.Number <> 0 Then
            ShowError()
            Err.Clear()
        End If
    End Function

End Class
