''' <summary>
''' Converts one fixed worksheet of a C1Excel workbook into rows of the PdfStreamHead table through
''' the shared Database object. XlsToMdb2 walks the sheet in 43-row pages and hands each page to
''' XlsToMdbUtiwake, XlsToMdbDaika or XlsToMdbKousyu, depending on the code text in the page header
''' cell or the code carried over from an earlier page. The page number, the running line number and
''' the current user code are passed by reference, so these methods share that state across pages.
''' The Get* routines fill caller arrays with the fixed file, sheet and document names that match
''' this import.
''' </summary>
Public Class ExcelDbImporter
#Region "Work Screen Control"
    ''' <summary>
    ''' Always leaves the caller's array with exactly one element holding an empty string.
    ''' </summary>
    Public Sub GetFileNames(ByRef sFileNames() As String)
        On Error Resume Next
        ReDim sFileNames(0)
        sFileNames(0) = ""
    End Sub

    ''' <summary>
    ''' Returns a one-element array holding the only sheet name that XlsToMdb acts on.
    ''' </summary>
    Public Sub GetSheetNames(ByRef sSheetNames() As String)
        On Error Resume Next
        ReDim sSheetNames(0)
        sSheetNames(0) = "金抜設計書"
    End Sub

    ''' <summary>
    ''' Writes into the caller's array without resizing it, so the array must reach at least (1, 6);
    ''' under On Error Resume Next any out-of-range store is skipped silently. The second indexes 5
    ''' and 6 are the same values the import writes to column 34 for the two code kinds.
    ''' </summary>
    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next

        '各ドキュメントに対応するシート名　コメント部分
        sDocumentNames(0, 4) = "本工事費内訳書"
        sDocumentNames(0, 5) = "内訳書"
        sDocumentNames(1, 5) = "第,号内訳書"
        sDocumentNames(0, 6) = "代価表"
        sDocumentNames(1, 6) = "第,号代価表"
    End Sub
#End Region
#Region "XLS->MDB Initialize Control"

    ''' <summary>
    ''' Adds two marker rows, one per report kind, with ReportNo, LineNo and PageNo set to -1 and
    ''' the code format text in hName, so they fall outside the real numbering, which starts at 0 or
    ''' 1.
    ''' </summary>
    Public Function XlsToMdbInitType() As Integer
        On Error Resume Next

        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", genumReport.eMeisai)
        Database.AddData("ReportNo", -1)
        Database.AddData("LineNo", -1)
        Database.AddData("PageNo", -1)
        Database.AddData("Level3", "UserCodeFormat")
        Database.AddData("hName", "第,号内訳書")
        Database.AddUpdate()

        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", genumReport.eDaika1)
        Database.AddData("ReportNo", -1)
        Database.AddData("LineNo", -1)
        Database.AddData("PageNo", -1)
        Database.AddData("Level3", "UserCodeFormat")
        Database.AddData("hName", "第,号代価表")
        Database.AddUpdate()

    End Function
#End Region
#Region "XLS->MDB Control"
    ''' <summary>
    ''' Any other sheet name does nothing and returns the default 0.
    ''' </summary>
    Public Function XlsToMdb(ByRef xlsBook As C1.C1Excel.C1XLBook, ByRef sSheetName As String) As Integer
        On Error Resume Next
        If sSheetName = "金抜設計書" Then
            XlsToMdb = XlsToMdb2(xlsBook, "金抜設計書を読込中...", "3/4", 10, 90)
        End If

        ' The error is shown once and then cleared, so no error state reaches the caller.
        If Err.Number <> 0 Then ShowError()
        If Err.Number <> 0 Then Err.Clear()
    End Function

    ''' <summary>
    ''' lMsgStart and lMsgEnd bound the progress value reported while the rows are scanned.
    ''' </summary>
    Private Function XlsToMdb2(ByRef xlsBook As C1.C1Excel.C1XLBook, ByVal sMsg1 As String, ByVal sMsg2 As String, ByVal lMsgStart As Long, ByVal lMsgEnd As Long) As Long
        On Error Resume Next

        Dim lSheetRowCount As Long, bValUnitIsNull As Boolean, bEndKousyu As Boolean
        Dim i As Long, lPageNo As Long, lLineNo As Long, lReportNo As Long, lDaikaNo As Long
        Dim sUserCode As String
        Dim xlsSheet As C1.C1Excel.XLSheet

        ' Holds the code of the document now being read, so a continuation page whose header cell
        ' is empty goes to the same handler as the page before it; the handlers update it by
        ' reference and set it to "END" when a document finishes.
        sUserCode = ""

        With gclsXls
            .ProgressSub(sMsg1, sMsg2, lMsgStart)
        End With

        ' The sheet is taken by its fixed name, not by sSheetName.
        xlsSheet = xlsBook.Sheets("金抜設計書")
        With xlsSheet

            lSheetRowCount = .Rows.Count
            lPageNo = 1
            lLineNo = 1

            ' Each page takes 43 rows, and the first page starts at row 86; for example, pages
            ' start at 86, 129, 172 and so on while the row is within .Rows.Count.
            For i = 86 To lSheetRowCount Step 43
                ' Pages whose header cell is blank and whose last code is "END" match neither
                ' pattern, so they fall through to the Else branch.
                If (ThatsNull(.Item(i + 2, 2).Text) Like "第*号内訳書") Or _
                    (.Item(i + 2, 2).Text = "" And _
                    sUserCode Like "第*号内訳書") Then

                    XlsToMdbUtiwake(xlsSheet, i, lPageNo, lLineNo, lReportNo, sUserCode)
                ElseIf (.Item(i + 2, 2).Text Like "第*号代価表") Or _
                    (.Item(i + 2, 2).Text = "" And _
                    sUserCode Like "第*号代価表") Then
                    XlsToMdbDaika(xlsSheet, i, lPageNo, lLineNo, lDaikaNo, sUserCode, bValUnitIsNull)
                Else
                    '１行しか書かれていない内訳書がある
                    If bEndKousyu = False Then
                        ' bEndKousyu is set once the end marker has been seen, so later unmatched
                        ' pages add no more of these rows.
                        XlsToMdbKousyu(xlsSheet, i, lPageNo, lLineNo, bEndKousyu)
                    End If
                End If

                ' Counts every page, whichever branch ran, so PageNo matches the position of the
                ' page in the sheet.
                lPageNo = lPageNo + 1
                With gclsXls
                    ' The value is scaled linearly between lMsgStart and lMsgEnd; for example,
                    ' with 1000 rows, start 10 and end 90, row 86 gives Int(0.086 * 80) + 10 = 16.
                    .ProgressSub(sMsg1, sMsg2, Int((i / lSheetRowCount) * (lMsgEnd - lMsgStart)) + lMsgStart)
                End With
            Next

        End With


    End Function

    ''' <summary>
    ''' Reads up to nine 4-row lines of a page that is not one of the two coded document kinds, and
    ''' writes each kept line as report eUtiwake, number 1.
    ''' </summary>
    Private Function XlsToMdbKousyu(ByRef xlsSheet As C1.C1Excel.XLSheet, ByVal lSheetRow As Long, ByVal lPageNo As Long, _
                                ByRef lLineNo As Long, ByRef bEndKousyu As Boolean) As Long
        On Error Resume Next
        Dim j As genumCol
        Dim lShitei As Long, sTemp As String
        Dim sVal(40) As String

        Dim C As Long

        With xlsSheet

            ' The lines begin 6 rows below the page start; lSheetRow is ByVal, so moving it here
            ' does not affect the caller's loop.
            lSheetRow = lSheetRow + 6

            For C = 0 To 8
                ' Reaching this marker in column 0 ends the section for this call and, through
                ' bEndKousyu, for the rest of the sheet.
                If .Item(lSheetRow, 0).Text = "＊直接工事費＊" Then
                    bEndKousyu = True
                    Exit For
                End If

                ' Every line starts from a cleared array, with the numeric columns set to "0" so
                ' unread values are written as zero rather than empty.
                Array.Clear(sVal, 0, sVal.Length)
                sVal(18) = "0"
                sVal(19) = "0"
                sVal(27) = "0"
                sVal(28) = "0"
                sVal(29) = "0"
                sVal(30) = "0"
                sVal(31) = "0"
                sVal(32) = "0"
                sVal(33) = "0"
                sVal(34) = "0"

                ' lShitei is not reset for each line, so a line with empty columns 0 and 1 keeps
                ' the value of the line above it.
                sVal(23) = .Item(lSheetRow, 0).Text
                If Len(sVal(23)) > 0 Then
                    lShitei = 3
                End If

                ' A column-0 text starting with "＊" sets lShitei to -1, and the line is skipped
                ' unless column 1 is also filled; -1 carries to the following lines until column 0
                ' or 1 has text again.
                If Left(sVal(20 + lShitei), 1) = "＊" Then
                    lShitei = -1
                End If

                ' Text in column 1 marks a detailed line (lShitei 4) with its own unit and
                ' quantity.
                sVal(24) = .Item(lSheetRow, 1).Text
                If Len(sVal(24)) > 0 Then
                    lShitei = 4
                End If

                ' Builds the description from up to three rows of column 6 with at most one line
                ' break; for example, "A", "B" and "C" become "A", a break, "B C".
                sVal(25) = DeleteDoubleSpace(.Item(lSheetRow + 1, 6).Text)

                If Len(.Item(lSheetRow + 2, 6).Text) > 0 Then
                    If Len(sVal(25)) = 0 Then
                        sVal(25) = .Item(lSheetRow + 2, 6).Text
                    Else
                        sVal(25) = sVal(25) & vbCrLf & .Item(lSheetRow + 2, 6).Text
                    End If
                End If

                ' A third row is joined with a line break only when no break has been used yet;
                ' otherwise it is joined with a space.
                If Len(.Item(lSheetRow + 3, 6).Text) > 0 Then
                    If Len(sVal(25)) = 0 Then
                        sVal(25) = .Item(lSheetRow + 3, 6).Text
                    Else
                        If InStr(sVal(25), vbCrLf) = 0 Then
                            sVal(25) = sVal(25) & vbCrLf & .Item(lSheetRow + 3, 6).Text
                        Else
                            sVal(25) = sVal(25) & " " & .Item(lSheetRow + 3, 6).Text
                        End If
                    End If
                End If

                ' For lines that are not detailed, the description is moved onto the column-0 name
                ' as one space-joined string and cleared.
                If lShitei < 4 And Len(sVal(25)) > 0 Then
                    sVal(23) = sVal(23) & " " & _
                                                Replace(sVal(25), vbCrLf, " ")
                    sVal(25) = ""
                End If

                ' Lines that are not detailed are always written as one "式" unit with quantity 1.
                If lShitei < 4 Then
                    sVal(genumCol.eUnit) = "式"
                    sVal(27) = "1"
                Else
                    ' An empty unit becomes a full-width space; the unit column is later written
                    ' without Trim or DeleteDoubleSpace, so this value is stored exactly as set.
                    sVal(genumCol.eUnit) = DeleteDoubleSpace(.Item(lSheetRow + 3, 28).Text)
                    If Len(sVal(genumCol.eUnit)) = 0 Then sVal(genumCol.eUnit) = "　"

                    '納品数量
                    sVal(27) = Format(.Item(lSheetRow + 3, 22).Text, "")

                    If Not IsNumeric(sVal(27)) Then
                        sVal(27) = "0"
                    End If
                End If
                'ユーザーコード
                sTemp = .Item(lSheetRow + 3, 51).Text
                ' A code cell matching either pattern stores the result of GetNumInText in column
                ' 33, plus 5 or 6 in column 34, but only when that result is numeric; otherwise
                ' both keep "0".
                If sTemp Like "第*号内訳書" Then
                    sTemp = GetNumInText(sTemp)
                    If IsNumeric(sTemp) Then
                        sVal(33) = sTemp
                        sVal(34) = 5
                    End If
                ElseIf sTemp Like "第*号代価表" Then
                    ' Hyphens are removed before GetNumInText for the second pattern only.
                    sTemp = Replace(sTemp, "-", "")
                    sTemp = GetNumInText(sTemp)
                    If IsNumeric(sTemp) Then
                        sVal(33) = sTemp
                        sVal(34) = 6
                    End If
                Else
                    sTemp = ""
                End If
                '数量
                sVal(35) = .Item(lSheetRow + 3, 44).Text

                ' Rows with lShitei -1 are not written, yet they still take a line number below.
                If lShitei >= 0 And lShitei <= 4 Then
                    Database.AddNew("PdfStreamHead")
                    Database.AddData("ReportId", genumReport.eUtiwake)
                    Database.AddData("ReportNo", 1)
                    Database.AddData("LineNo", lLineNo)
                    Database.AddData("PageNo", lPageNo)

                    ' Every column from eMusi to eLast is written under its gsColName name, all
                    ' except the unit after Trim and DeleteDoubleSpace.
                    For j = genumCol.eMusi To genumCol.eLast
                        If j = genumCol.eUnit Then
                            Database.AddData(gsColName(j), sVal(j))
                        Else
                            Database.AddData(gsColName(j), DeleteDoubleSpace(Trim(sVal(j))))
                        End If
                    Next

                    Database.AddUpdate()
                End If

                ' The line number advances for every slot read, whether or not a row was written.
                lLineNo = lLineNo + 1
                lSheetRow = lSheetRow + 4
            Next

        End With

        ' Errors are swallowed by On Error Resume Next, so the result is the last error number, or
        ' 0.
        XlsToMdbKousyu = Err.Number

        If Err.Number <> 0 Then ShowError()
        If Err.Number <> 0 Then Err.Clear()
    End Function

    ''' <summary>
    ''' Reads one page of a document whose code matches the first pattern: an optional header row,
    ''' then up to nine 4-row detail lines, all written as report eMeisai.
    ''' </summary>
    Private Function XlsToMdbUtiwake(ByRef xlsSheet As C1.C1Excel.XLSheet, ByVal lSheetRow As Long, ByVal lPageNo As Long, _
                                    ByRef lLineNo As Long, ByRef lReportNo As Long, ByRef sUserCode As String) As Long
        On Error Resume Next
        Dim j As genumCol, C As Long
        Dim sVal(40) As String
        Dim sTemp As String
        sTemp = ""

        With xlsSheet
            '１行目
            If sUserCode = "END" And xlsSheet.Item(lSheetRow + 2, 2).Text = "" Then
                Exit Function
            End If

            ' Only a page with a code in its header cell starts a new document and writes its
            ' header row.
            If Len(.Item(lSheetRow + 2, 2).Text) > 0 Then
                Array.Clear(sVal, 0, sVal.Length)
                sVal(18) = "0"
                sVal(19) = "0"
                sVal(27) = "0"
                sVal(28) = "0"
                sVal(29) = "0"
                sVal(30) = "0"
                sVal(31) = "0"
                sVal(32) = "0"
                sVal(33) = "0"
                ' The header row is always tagged 5 in column 34, with column 33 set from the
                ' header code when GetNumInText yields a number.
                sVal(34) = 5

                ' An empty name becomes a full-width space.
                sVal(24) = .Item(lSheetRow + 1, 16).Text
                If sVal(24) = "" Then
                    sVal(24) = "　"
                End If

                sVal(25) = DeleteDoubleSpace(.Item(lSheetRow + 1, 33).Text)

                If Len(.Item(lSheetRow + 2, 33).Text) > 0 Then
                    If Len(sVal(25)) = 0 Then
                        sVal(25) = .Item(lSheetRow + 2, 33).Text
                    Else
                        sVal(25) = sVal(25) & vbCrLf & .Item(lSheetRow + 2, 33).Text
                    End If
                End If

                If Len(.Item(lSheetRow + 3, 33).Text) > 0 Then
                    If Len(sVal(25)) = 0 Then
                        sVal(25) = .Item(lSheetRow + 3, 33).Text
                    ElseIf InStr(sVal(25), vbCrLf) = 0 Then
                        sVal(25) = sVal(25) & vbCrLf & .Item(lSheetRow + 3, 33).Text
                    Else
                        sVal(25) = sVal(25) & " " & .Item(lSheetRow + 3, 33).Text
                    End If
                End If

                ' Stored by reference so that continuation pages with a blank header cell are sent
                ' back here.
                sUserCode = .Item(lSheetRow + 2, 2).Text

                If sUserCode Like "第*号内訳書" Then
                    sTemp = GetNumInText(sUserCode)
                End If

                If IsNumeric(sTemp) Then
                    sVal(33) = sTemp
                End If

                sVal(27) = 1
                sVal(genumCol.eUnit) = "式"
                ' Each new document takes the next report number and restarts detail lines at 1;
                ' the header itself is written with LineNo 0.
                lReportNo = lReportNo + 1
                lLineNo = 1

                Database.AddNew("PdfStreamHead")
                Database.AddData("ReportId", genumReport.eMeisai)
                Database.AddData("ReportNo", lReportNo)
                Database.AddData("LineNo", 0)
                Database.AddData("PageNo", lPageNo)

                For j = genumCol.eMusi To genumCol.eLast
                    If j = genumCol.eUnit Then
                        Database.AddData(gsColName(j), sVal(j))
                    Else
                        Database.AddData(gsColName(j), DeleteDoubleSpace(Trim(sVal(j))))
                    End If
                Next

                Database.AddUpdate()
            End If

            ' Detail lines begin 6 rows below the page start, whether or not a header was read.
            lSheetRow = lSheetRow + 6
            For C = 0 To 8
                ' A "＊＊" prefix in column 6 of the third row ends the document: the code becomes
                ' "END" and this page stops.
                If Left(.Item(lSheetRow + 2, 6).Text, 2) = "＊＊" Then
                    sUserCode = "END"
                    Exit For
                End If

                Array.Clear(sVal, 0, sVal.Length)
                sVal(18) = "0"
                sVal(19) = "0"
                sVal(27) = "0"
                sVal(28) = "0"
                sVal(29) = "0"
                sVal(30) = "0"
                sVal(31) = "0"
                sVal(32) = "0"
                sVal(33) = "0"
                sVal(34) = "0"

                ' Here the name comes from column 1 and the description from two rows of column 2,
                ' joined with a line break.
                sVal(24) = .Item(lSheetRow, 1).Text
                sVal(25) = DeleteDoubleSpace(.Item(lSheetRow + 1, 2).Text)
                If Len(.Item(lSheetRow + 2, 2).Text) > 0 Then
                    If Len(sVal(25)) = 0 Then
                        sVal(25) = .Item(lSheetRow + 2, 2).Text
                    Else
                        sVal(25) = sVal(25) & vbCrLf & .Item(lSheetRow + 2, 2).Text
                    End If
                End If

                sVal(genumCol.eUnit) = DeleteDoubleSpace(.Item(lSheetRow + 3, 28).Text)
                If Len(sVal(genumCol.eUnit)) = 0 Then sVal(genumCol.eUnit) = "　"

                '納品数量
                sVal(27) = Format(.Item(lSheetRow + 3, 22).Text, "")
                If Not IsNumeric(sVal(27)) Then
                    sVal(27) = "0"
                End If

                'ユーザーコード
                sTemp = .Item(lSheetRow + 3, 51).Text

                ' When the code cell matches neither pattern, the description has its line break
                ' replaced with a space, so free text stays on one line.
                If sTemp Like "第*号内訳書" Then
                    sTemp = GetNumInText(sTemp)
                    If IsNumeric(sTemp) Then
                        sVal(33) = sTemp
                        sVal(34) = 5
                    End If
                ElseIf sTemp Like "第*号代価表" Then
                    sTemp = Replace(sTemp, "-", "")
                    sTemp = GetNumInText(sTemp)
                    If IsNumeric(sTemp) Then
                        sVal(33) = sTemp
                        sVal(34) = 6
                    End If
                Else
                    '内訳書の備考欄に代価・内訳と関係ない文字が入力されている
                    sVal(25) = Replace(sVal(25), vbCrLf, " ")
                End If

                ' This value is read from column 46, where the other line readers use column 44.
                sVal(35) = .Item(lSheetRow + 3, 46).Text

                ' Lines with an empty name are skipped, though lLineNo still advances below.
                If Len(sVal(24)) > 0 Then
                    Database.AddNew("PdfStreamHead")
                    Database.AddData("ReportId", genumReport.eMeisai)
                    Database.AddData("ReportNo", lReportNo)
                    Database.AddData("LineNo", lLineNo)
                    Database.AddData("PageNo", lPageNo)

                    For j = genumCol.eMusi To genumCol.eLast
                        If j = genumCol.eUnit Then
                            Database.AddData(gsColName(j), sVal(j))
                        Else
                            Database.AddData(gsColName(j), DeleteDoubleSpace(Trim(sVal(j))))
                        End If
                    Next

                    Database.AddUpdate()
                End If

                lLineNo = lLineNo + 1
                lSheetRow = lSheetRow + 4

            Next
        End With

        XlsToMdbUtiwake = Err.Number

        If Err.Number <> 0 Then ShowError()
        If Err.Number <> 0 Then Err.Clear()

    End Function

    ''' <summary>
    ''' Reads one page of a document whose code matches the second pattern, writes its header row
    ''' and up to twelve 3-row detail lines as report eDaika1, and uses its own report counter,
    ''' separate from the one used for eMeisai.
    ''' </summary>
    Private Function XlsToMdbDaika(ByRef xlsSheet As C1.C1Excel.XLSheet, ByVal lSheetRow As Long, ByVal lPageNo As Long, _
                                    ByRef lLineNo As Long, ByRef lReportNo As Long, ByRef sUserCode As String, ByRef bValUnitIsNull As Boolean) As Long
        On Error Resume Next
        Dim j As genumCol, C As Long
        Dim sVal(40) As String
        Dim sTemp As String
        Dim l As Long
        sTemp = ""

        With xlsSheet

            If sUserCode = "END" And .Item(lSheetRow + 2, 2).Text = "" Then
                Exit Function
            End If

            If Len(.Item(lSheetRow + 2, 2).Text) > 0 Then
                ' The flag is cleared only when a new document starts, so it still applies on
                ' continuation pages of the same document.
                bValUnitIsNull = False

                Array.Clear(sVal, 0, sVal.Length)
                sVal(18) = "0"
                sVal(19) = "0"
                sVal(27) = "0"
                sVal(28) = "0"
                sVal(29) = "0"
                sVal(30) = "0"
                sVal(31) = "0"
                sVal(32) = "0"
                sVal(33) = "0"
                sVal(34) = 6

                ' The header name is read from column 15, where eMeisai headers use column 16, and
                ' it gets no full-width space fallback.
                sVal(24) = .Item(lSheetRow + 1, 15).Text

                sVal(25) = DeleteDoubleSpace(.Item(lSheetRow + 1, 33).Text)

                If Len(.Item(lSheetRow + 2, 33).Text) > 0 Then
                    If Len(sVal(25)) = 0 Then
                        sVal(25) = .Item(lSheetRow + 2, 33).Text
                    Else
                        sVal(25) = sVal(25) & vbCrLf & .Item(lSheetRow + 2, 33).Text
                    End If
                End If

                ' The third description part is taken from column 52 of the third row.
                If Len(.Item(lSheetRow + 3, 52).Text) > 0 Then
                    If Len(sVal(25)) = 0 Then
                        sVal(25) = .Item(lSheetRow + 3, 52).Text
                    ElseIf InStr(sVal(25), vbCrLf) = 0 Then
                        sVal(25) = sVal(25) & vbCrLf & .Item(lSheetRow + 3, 52).Text
                    Else
                        sVal(25) = sVal(25) & " " & .Item(lSheetRow + 3, 52).Text
                    End If
                End If

                sUserCode = .Item(lSheetRow + 2, 2).Text

                ' Hyphens are removed before GetNumInText; a non-numeric result leaves column 33
                ' at "0".
                If sUserCode Like "第*号代価表" Then
                    sTemp = Replace(sUserCode, "-", "")
                    sTemp = GetNumInText(sTemp)
                End If

                If IsNumeric(sTemp) Then
                    sVal(33) = sTemp
                End If
                sVal(27) = "1"
                sVal(genumCol.eUnit) = "　"

                ' Looks for a total row or a per-unit row at rows 7, 10, ..., 40 of this page; a
                ' total supplies both quantity and unit, a per-unit row supplies only the unit,
                ' and a blank total quantity sets bValUnitIsNull.
                For C = 7 To 41 Step 3
                    If .Item(lSheetRow + C, 1).Text = "＊＊＊合計＊＊＊" Then
                        If .Item(lSheetRow + C, 19).Text <> "" Then
                            sVal(27) = .Item(lSheetRow + C, 19).Text
                        Else
                            bValUnitIsNull = True
                        End If
                        sVal(genumCol.eUnit) = Trim(.Item(lSheetRow + C, 25).Text)
                        Exit For
                    ElseIf .Item(lSheetRow + C, 1).Text = "＊＊単位当り＊＊" Then
                        sVal(genumCol.eUnit) = Trim(.Item(lSheetRow + C, 25).Text)
                        Exit For
                    End If
                Next
                ' When the loop runs to its end, C is 43, and the search repeats on up to five
                ' following pages, 43 rows apart.
                If C > 41 Then
                    For l = 43 To 215 Step 43
                        For C = 7 To 41 Step 3
                            If .Item(lSheetRow + l + C, 1).Text = "＊＊＊合計＊＊＊" Then
                                sVal(27) = Format(.Item(lSheetRow + l + C, 19).Text, "")

                                sVal(genumCol.eUnit) = Trim(.Item(lSheetRow + l + C, 25).Text)
                                Exit For
                            ElseIf .Item(lSheetRow + l + C, 1).Text = "＊＊単位当り＊＊" Then
                                sVal(genumCol.eUnit) = Trim(.Item(lSheetRow + l + C, 25).Text)
                                Exit For
                            End If
                        Next
                        ' C is 41 or less only after an Exit For, meaning a match was found on
                        ' that page.
                        If C <= 41 Then
                            Exit For
                        End If
                    Next
                End If

                lReportNo = lReportNo + 1
                lLineNo = 1

                Database.AddNew("PdfStreamHead")
                Database.AddData("ReportId", genumReport.eDaika1)
                Database.AddData("ReportNo", lReportNo)
                Database.AddData("LineNo", 0)
                Database.AddData("PageNo", lPageNo)

                For j = genumCol.eMusi To genumCol.eLast
                    If j = genumCol.eUnit Then
                        Database.AddData(gsColName(j), sVal(j))
                    Else
                        Database.AddData(gsColName(j), DeleteDoubleSpace(Trim(sVal(j))))
                    End If
                Next

                Database.AddUpdate()

            End If

            lSheetRow = lSheetRow + 6

            ' Each detail line takes 3 rows, for twelve lines in each page.
            For C = 0 To 11
                Array.Clear(sVal, 0, sVal.Length)
                sVal(18) = "0"
                sVal(19) = "0"
                sVal(27) = "0"
                sVal(28) = "0"
                sVal(29) = "0"
                sVal(30) = "0"
                sVal(31) = "0"
                sVal(32) = "0"
                sVal(33) = "0"
                sVal(34) = "0"

                sVal(24) = .Item(lSheetRow, 1).Text
                sVal(25) = DeleteDoubleSpace(.Item(lSheetRow + 1, 2).Text)
                If Len(.Item(lSheetRow + 2, 2).Text) > 0 Then
                    If Len(sVal(25)) = 0 Then
                        sVal(25) = .Item(lSheetRow + 2, 2).Text
                    Else
                        sVal(25) = sVal(25) & vbCrLf & .Item(lSheetRow + 2, 2).Text
                    End If
                End If

                ' Unit and quantity are read from the second row of the line, in columns 25 and
                ' 19.
                sVal(genumCol.eUnit) = DeleteDoubleSpace(.Item(lSheetRow + 1, 25).Text)
                If Len(sVal(genumCol.eUnit)) = 0 Then sVal(genumCol.eUnit) = "　"

                sVal(27) = Format(.Item(lSheetRow + 1, 19).Text, "")
                If Not IsNumeric(sVal(27)) Then
                    sVal(27) = "0"
                End If
                ' When the document total had no quantity, every detail quantity is written as 0.
                If bValUnitIsNull Then sVal(27) = "0"

                'ユーザーコード
                sTemp = .Item(lSheetRow, 50).Text
                If sTemp Like "第*号内訳書" Then
                    sTemp = GetNumInText(sTemp)
                    If IsNumeric(sTemp) Then
                        sVal(33) = sTemp
                        sVal(34) = 5
                    End If
                ElseIf sTemp Like "第*号代価表" Then
                    sTemp = Replace(sTemp, "-", "")
                    sTemp = GetNumInText(sTemp)
                    If IsNumeric(sTemp) Then
                        sVal(33) = sTemp
                        sVal(34) = 6
                    End If
                Else
                    '内訳書の備考欄に代価・内訳と関係ない文字が入力されている
                    sVal(25) = Replace(sVal(25), vbCrLf, " ")
                End If

                sVal(35) = .Item(lSheetRow + 2, 44).Text

                If Len(sVal(24)) > 0 Then
                    Database.AddNew("PdfStreamHead")
                    Database.AddData("ReportId", genumReport.eDaika1)
                    Database.AddData("ReportNo", lReportNo)
                    Database.AddData("LineNo", lLineNo)
                    Database.AddData("PageNo", lPageNo)

                    For j = genumCol.eMusi To genumCol.eLast
                        If j = genumCol.eUnit Then
                            Database.AddData(gsColName(j), sVal(j))
                        Else
                            Database.AddData(gsColName(j), DeleteDoubleSpace(Trim(sVal(j))))
                        End If
                    Next

                    Database.AddUpdate()

                End If


                lLineNo = lLineNo + 1
                ' The line number and row move on even when the line was skipped.
                lSheetRow = lSheetRow + 3

            Next
        End With

        ' Because On Error Resume Next swallows errors, the result is the last error number, or 0,
        ' before it is shown and cleared.
        XlsToMdbDaika = Err.Number

        If Err.Number <> 0 Then ShowError()
        If Err.Number <> 0 Then Err.Clear()
    End Function
#End Region
End Class
