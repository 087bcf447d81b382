' Converts an Excel workbook set or a CSV file into the work database. It resolves a
' seven-character format ID, picks a matching importer object, and lets that importer fill
' PdfStreamHead and PdfStreamTj after both tables are emptied. Each public entry point first sets
' shared globals (work DB path, parent form, application path, auto-select flag) and points
' gclsXls at this instance so progress can be raised through ProgressSub while the importer runs;
' gclsXls is reset to Nothing afterwards. XlsToMdb opens the related workbooks with OpenXlsBooks,
' passes each matched sheet to the importer and disposes them with CloseXls. Both paths end with
' the multi-book dialog cleanup and a check that at least one header row was written.
Imports System.Runtime.InteropServices
Imports C1.C1Excel


''' <summary>
''' ProgId gives the COM registration name by which late-bound COM clients create this class.
''' </summary>
<ProgId("clsXls_NET.clsXls")> _
Public Class ProgressReporter
    ''' <summary>
    ''' Reset to False at the start of each conversion and set to True when the format dialog is
    ''' cancelled or no format ID is obtained; exposed read-only through Cancel.
    ''' </summary>
    Private mbCancel As Boolean

    ''' <summary>
    ''' Arguments are ByRef, so a handler can change them; ProgressSub forwards its own ByRef
    ''' parameters, so such changes reach the caller's variables when the caller passed variables
    ''' rather than literals.
    ''' </summary>
    Public Event Progress(ByRef sProc As String, ByRef sMsg As String, ByRef lPer As Integer)
    Friend Sub ProgressSub(ByRef sProc As String, ByRef sMsg As String, ByRef lPer As Integer)
        ' Errors thrown by an event handler are cleared here, so a failing listener does not stop
        ' the conversion.
        On Error Resume Next
        RaiseEvent Progress(sProc, sMsg, lPer)
        If Err.Number Then Err.Clear()
    End Sub


    ''' <summary>
    ''' 処理を中止するかどうか
    ''' </summary>
    Public ReadOnly Property Cancel() As Boolean
        Get
            On Error Resume Next
            Cancel = mbCancel
            If Err.Number Then Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' スタッフモードかどうか
    ''' </summary>
    ''' <value>True(スタッフモード）、False</value>
    Property StaffMode() As Boolean
        Get
            On Error Resume Next
            ' Backed by the global gbStaffMode rather than an instance field, so every reader of
            ' that global sees the value set through any instance.
            StaffMode = gbStaffMode
            If Err.Number Then Err.Clear()
        End Get
        Set(ByVal v As Boolean)
            On Error Resume Next
            gbStaffMode = v
            If Err.Number Then Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' ML実行ファイルのフルパス指定（NRコールを行うときに指定 ex.("C:\Windows\System32\mstsc.exe")
    ''' </summary>
    Property MLAppPath() As String
        Get
            On Error Resume Next
            ' Stored in the global gsMLAppPath, shared by all instances.
            MLAppPath = gsMLAppPath
            If Err.Number Then Err.Clear()
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            gsMLAppPath = value
            If Err.Number Then Err.Clear()
        End Set
    End Property


    ''' <summary>
    ''' xlsファイル変換
    ''' </summary>
    ''' <param name="sFileFullName">対象エクセルファイルフルパス</param>
    ''' <param name="sDbWorkPath">DBパス</param>
    ''' <param name="sDefPath">書式パス(省略可)</param>
    ''' <param name="lFlg">0x1:複数ブック自動選択フラグ</param>
    ''' <param name="frmParent">親フォーム(省略可 モーダル表示する時に必要)</param>
    ''' <returns>0(正常終了) 0以外：エラー</returns>
    Public Function XlsToMdb(ByVal sFileFullName As String, ByVal sDbWorkPath As String, ByVal sDefPath As String, ByVal lFlg As Integer, ByVal frmParent As Form) As Integer
        ' With Resume Next, a failing statement is skipped and execution continues; an error still
        ' pending at the end replaces the return code.
        On Error Resume Next
        Dim classInst As Object
        Dim n As Integer
        Dim nReturnCode As Integer
        Dim nConvertFile() As Short
        Dim sDefId As String
        Dim sDocumentName(,) As String
        Dim sFileNames() As String, sSheetNames() As String
        Dim xlsBook() As C1XLBook = Nothing

        nReturnCode = 0
        mbCancel = False

        ' Only bit 0 of lFlg is tested: lFlg = 3 gives 3 And 1 = 1, so True; lFlg = 2 gives 0, so
        ' False.
        gbDebugMultiBookAutoSelect = ((lFlg And 1) > 0)
        gsXlsFileNameOriginal = sFileFullName
        Database.ConnectionPath = sDbWorkPath
        gfrmParent = frmParent
        gsAppPath = My.Application.Info.DirectoryPath
        ' Guarantees a trailing separator so names can be appended directly: C:\App becomes
        ' C:\App\, while a path already ending in \ or / is kept as is.
        Select Case Right(gsAppPath, 1)
            Case "\", "/"
            Case Else
                gsAppPath = gsAppPath & "\"
        End Select


        Call InitDefList()        '//書式定義内容  初期化
        Call InitColName()            '//シート内容  初期化

        ' Without a format path the user picks the format in a modal dialog owned by frmParent; on
        ' cancel the function returns 0 before any table is cleared, so callers must read Cancel
        ' to tell a cancel from success.
        If sDefPath = "" Then
            Using OpenDefForm As New frmDefOpen            '//テスト用書式選択フォーム
                OpenDefForm.ShowDialog(frmParent)
                mbCancel = OpenDefForm.Cancel
                sDefId = OpenDefForm.DefId
                OpenDefForm.Close()
                OpenDefForm.Dispose()
            End Using

            If mbCancel Then Return XlsToMdb
        Else
            ' Only the first seven characters become the format ID, e.g. "9271401_def" gives
            ' "9271401". A shorter path makes Substring raise an error that Resume Next skips,
            ' leaving sDefId Nothing, which VB compares equal to "", so the missing-format message
            ' is shown.
            sDefId = sDefPath.Substring(0, 7)
            If sDefId = "" Then
                MsgBox("書式ファイルが存在しません")
                mbCancel = True
                Return XlsToMdb
            End If
        End If

        ' Both output tables are emptied before any importer runs, so results never mix with a
        ' previous call; in Jet SQL, WHERE 1 is true for every row.
        Call ProgressSub("エクセル変換の初期化中...", "1/4", 0)
        Database.Execute("DELETE * FROM PdfStreamTj WHERE 1;")
        Database.Execute("DELETE * FROM PdfStreamHead WHERE 1;")
        ' One-element arrays give each variable a valid bound before it is passed ByRef;
        ' InitDocumentName then resizes sDocumentName to cover every report kind.
        ReDim sDocumentName(1, 0)
        ReDim sFileNames(0)
        ReDim sSheetNames(0)
        ReDim nConvertFile(0)

        Call InitDocumentName(sDocumentName)

        ' Must be set before the importer runs, because the progress calls below go through
        ' gclsXls rather than Me.
        gclsXls = Me

        '//書式定義毎の処理の初期化と、シート名の整合チェック
        Select Case sDefId
            ' Each known format ID maps to one importer class. An unknown ID shows an error and
            ' sets return code 999, which skips both the conversion and the final no-header check.
            Case "9082191"
                classInst = New ExcelToMdbImporter
            Case "9270009"
                classInst = New ExcelDbImporter
            Case "9271401"
                classInst = New SheetConverter
            Case "9271402"
                classInst = New WorkbookImporter
            Case "9271405"
                classInst = New EstimateSheetConverter
            Case "9330001"
                classInst = New ReportExporter
            Case "9440001"
                classInst = New EstimateSheetImporter
            Case "9440002"
                classInst = New BreakdownSheetImporter
            Case Else
                ShowError()
                nReturnCode = 999
                classInst = Nothing
        End Select
        If nReturnCode = 0 Then
            Call gclsXls.ProgressSub("エクセル変換の初期化中...", "2/4", 10)
            ' classInst is declared Object, so these calls are late bound: every importer class
            ' must expose XlsToMdbInitType, GetFileNames, GetSheetNames, GetDocumentNames and
            ' XlsToMdb with compatible signatures.
            classInst.XlsToMdbInitType()

            '//変換対象のファイルリスト名と、対象シート名リストの取得
            classInst.GetFileNames(sFileNames)
            classInst.GetSheetNames(sSheetNames)
            classInst.GetDocumentNames(sDocumentName)

            '//ファイルの読み込み
            Call OpenXlsBooks(sFileFullName, sFileNames, sSheetNames, xlsBook, nConvertFile)
            ' nConvertFile(n) holds the index of the book in which sheet sSheetNames(n) was found,
            ' or -1. With sheets {A, B}, A found in book 1 and B absent, it is {1, -1}, so only
            ' sheet A of book 1 is converted.
            For n = 0 To UBound(nConvertFile)
                If (nConvertFile(n) > -1) Then
                    classInst.XlsToMdb(xlsBook(nConvertFile(n)), ThatsNull(sSheetNames(n)))
                End If
            Next n
            ' Books are disposed before the header cleanup, which works only on database rows.
            Call CloseXls(xlsBook)

            Call gclsXls.ProgressSub("エクセル変換を終了中...", "4/4", 100)

            '//$Start-20120116
            '//ブックが複数ある場合、ヘッダ情報が登録された次に登録されたテーブル情報を1ページ目に登録する
            Call SetMdbStreamHeadCheckMultipleBook(sDocumentName)
            '//$End-20120116

        End If

        classInst = Nothing
        gclsXls = Nothing

        ' On success, zero header rows with LineNo above -1 means the importer recognized nothing,
        ' so the user is told the files did not match the format.
        If nReturnCode = 0 Then
            '//$Start-20080409 書式が一致しなかった場合の対応
            If Database.ExecuteScalarNum("SELECT COUNT(ReportId) FROM PdfStreamHead WHERE LineNo>-1") = 0 Then
                MsgBox("書式ファイルで定義されている情報と一致しなかったため、" & vbNewLine & "変換できませんでした。", , "確認メッセージ")
            End If
            '//$End-20080409 書式が一致しなかった場合の対応
        End If

        XlsToMdb = nReturnCode

        ' A pending runtime error number takes precedence over nReturnCode.
        If Err.Number Then XlsToMdb = Err.Number
        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>
    ''' 帳票の並び順をメンテナンスする際に別ブックから読み込む工事を判断するテーブルに同じ工事があるか調べる
    ''' </summary>
    ''' <param name="sDocumentName"></param>
    Private Sub SetMdbStreamHeadCheckMultipleBook(ByRef sDocumentName(,) As String)
        On Error Resume Next

        Dim i As Integer, t As Integer
        Dim n As Integer, p As Integer, c As Integer
        Dim sPos() As String, sTemp(), sPos1(), sPos2() As String
        Dim sSelect() As DataRow
        Dim sRtnA As String

        ' The dialog result is parsed below as comma-separated entries of semicolon-separated
        ' fields; an empty string means nothing is deleted.
        Using frmCheckBook As New frmCheckMultipleBook
            sRtnA = frmCheckBook.CheckMultipleBook(sDocumentName)
            frmCheckBook.Close()
            frmCheckBook.Dispose()
        End Using

        If sRtnA <> "" Then
            '//info,外壁,図面,照明器具リストの代価表と他書類の最大数を取得
            Using dt As DataTable = Database.DataTable("SELECT * FROM PdfStreamHead WHERE LineNo=0")

                sTemp = Split(sRtnA, ",")
                For n = 0 To UBound(sTemp)
                    sPos = Split(sTemp(n), ";")
                    ' Pads each entry to three fields so sPos(1) and sPos(2) exist even when the
                    ' entry is shorter; the added elements are Nothing.
                    ReDim Preserve sPos(2)

                    Select Case ThatsNullNum(sPos(0))
                        Case genumReport.eUtiwake
                            '//一度内訳番号と項目Noで削除した後、再度登録するように変更する、内訳毎に行を追加しようとすると
                            '//新しい内訳番号を作成する必要がある、
                            sPos1 = Split(sPos(1), ".")
                            ReDim Preserve sPos1(1)
                            sPos2 = Split(sPos(2), ".")
                            ReDim Preserve sPos2(1)

                            Database.Execute("DELETE FROM PdfStreamHead WHERE ReportId=4 AND (PageNo>=" & ThatsNullNum(sPos1(0)) & _
                                                   " AND PageNo <=" & ThatsNullNum(sPos2(0)) & _
                                                   ") AND (LineNo>=" & ThatsNullNum(sPos1(1)) & _
                                                   " AND LineNo <=" & ThatsNullNum(sPos2(1)) & _
                                                   ");")
                        ' Here the three fields are report kind, user code and page; the ReportNo
                        ' of the first snapshot row matching them selects the header rows of that
                        ' page to delete.
                        Case Is > genumReport.eUtiwake
                            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                                t = CInt(ThatsNullNum(sPos(0)))
                                c = CInt(ThatsNullNum(sPos(1)))
                                p = CInt(ThatsNullNum(sPos(2)))
                                sSelect = dt.Select("ReportId=" & t & " AND UserCode=" & c & " AND PageNo=" & p)
                                If Not sSelect Is Nothing AndAlso sSelect.Length > 0 Then
                                    i = CInt(sSelect(0).Item("ReportNo"))
                                    Database.Execute("DELETE FROM PdfStreamHead WHERE ReportId=" & t & " AND ReportNo=" & i & " AND PageNo=" & p & ";")
                                End If
                            End If
                    End Select
                Next
            End Using
        End If

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' XLSファイルオープン
    ''' </summary>
    ''' <param name="sFileFullName">対象ファイルフルパス</param>
    ''' <param name="sFileNames">対象ファイル名リスト返り値</param>
    ''' <param name="sSheetNames">変換対象シート名リスト返り値</param>
    ''' <param name="xlsBook">開いたブック  返り値</param>
    ''' <param name="nConvertFile">変換対象Bookリスト 返り値</param>
    Private Sub OpenXlsBooks(ByVal sFileFullName As String, ByRef sFileNames() As String, ByRef sSheetNames() As String, ByRef xlsBook() As C1XLBook, ByRef nConvertFile() As Short)
        ' Builds sibling file names from the selected file's base name plus each importer suffix,
        ' opens the ones that exist, and maps requested sheets to books.
        On Error Resume Next

        Dim n As Integer, m As Integer, l As Integer, p As Integer
        Dim sFile As String
        Dim sLeft As String
        Dim sExt As String = ""
        Dim sFileName As String

        ' Slashes are normalized first. A path without a folder separator resets sFileNames to one
        ' empty element and opens nothing, leaving xlsBook and nConvertFile as the caller passed
        ' them.
        sFileFullName = Replace(sFileFullName, "/", "\")
        l = InStrRev(sFileFullName, "\")
        If l = 0 Then
            ReDim sFileNames(0)
            Exit Sub
        End If

        sLeft = Left(sFileFullName, l)
        sFile = Mid(sFileFullName, l + 1)

        ' C:\d\EST_A.xls splits into sLeft "C:\d\", sFile "EST_A" and sExt ".xls"; a name without
        ' a dot gets an empty extension.
        l = InStrRev(sFile, ".")
        If l > 0 Then
            sExt = Mid(sFile, l)
            sFile = Left(sFile, l - 1)
        End If
        ' Strips any known suffix from the base so every sibling can be rebuilt as base + suffix +
        ' extension: with suffixes {"_A", "_B"}, "EST_A" becomes "EST_". Only the base side is
        ' upper-cased, so a suffix matches only if it is stored in upper case.
        For n = 0 To UBound(sFileNames)
            If Len(sFileNames(n)) > 0 Then
                If UCase(Right(sFile, Len(sFileNames(n)))) = sFileNames(n) Then
                    sFile = Left(sFile, Len(sFile) - Len(sFileNames(n)))
                End If
            End If
        Next

        ReDim gsXlsFileNames(UBound(sFileNames))
        ReDim xlsBook(UBound(sFileNames))

        ' "*" in the first slot means every sheet; otherwise there is one slot for each requested
        ' sheet name.
        If sSheetNames(0) <> "*" Then
            ReDim nConvertFile(UBound(sSheetNames))
        Else
            ReDim nConvertFile(0)
        End If
        ' -1 marks "sheet not found in any opened book".
        For n = 0 To UBound(nConvertFile)
            nConvertFile(n) = -1
        Next
        For n = 0 To UBound(sFileNames)
            ' gsXlsFileNames keeps the name before CheckFileNameLength is applied, while the file
            ' that is opened uses the checked name.
            gsXlsFileNames(n) = sLeft & sFile & sFileNames(n) & sExt
            sFileName = sLeft & sFile & sFileNames(n) & sExt
            sFileName = CheckFileNameLength(sFileName)
            ' Files missing on disk, or failing to open, leave xlsBook(n) as Nothing.
            If Dir(sFileName) <> "" Then
                If OpenXlsBook(sFileName, xlsBook(n)) = 0 Then
                    If sSheetNames(0) <> "*" Then
                        For m = 0 To xlsBook(n).Sheets.Count - 1
                            ' The search runs downward and stops at the first match, so when a
                            ' name is requested twice only its higher index is mapped. A sheet
                            ' found in several books maps to the last of them.
                            For p = UBound(sSheetNames) To 0 Step -1
                                If xlsBook(n).Sheets(m).Name = sSheetNames(p) Then
                                    nConvertFile(p) = n
                                    Exit For
                                End If
                            Next
                        Next
                    Else
                        ' In wildcard mode both lists are replaced by this book's sheets, so with
                        ' several books only the last one opened is converted.
                        ReDim sSheetNames(xlsBook(n).Sheets.Count - 1)
                        ReDim nConvertFile(xlsBook(n).Sheets.Count - 1)
                        For m = 0 To UBound(nConvertFile)
                            sSheetNames(m) = xlsBook(n).Sheets(m).Name
                            nConvertFile(m) = n
                        Next
                    End If
                End If
            End If
        Next n

        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' XLSファイルクローズ
    ''' </summary>
    ''' <param name="xlsBook">閉じるブックリスト</param>
    Private Sub CloseXls(ByRef xlsBook() As C1XLBook)
        On Error Resume Next
        Dim n As Integer

        ' Every opened book is disposed and its slot set to Nothing; a forced GC.Collect follows.
        For n = 0 To UBound(xlsBook)
            If xlsBook(n) Is Nothing = False Then
                xlsBook(n).Dispose()
                xlsBook(n) = Nothing
            End If
        Next        'n
        GC.Collect()
        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' 帳票別見出し名称変更用パラメータの初期化
    ''' </summary>
    ''' <param name="sDocumentName"></param>
    Private Sub InitDocumentName(ByRef sDocumentName(,) As String)
        On Error Resume Next
        Dim i As genumReport
        Dim s As String = ""
        Dim t As String = ""

        ' Row 0 holds each report's display name and row 1 a comma-separated pair of text pieces,
        ' e.g. "第,号明細書"; "," means both pieces are empty. An enum value with no matching Case
        ' reuses the previous s and t.
        ReDim sDocumentName(1, genumReport.eOther)
        For i = 0 To genumReport.eOther
            Select Case i
                Case genumReport.eInfo : s = "情報" : t = ","
                Case genumReport.eCover : s = "表紙" : t = ","
                Case genumReport.eKutiwake : s = "工種内訳書" : t = ","
                Case genumReport.eUtiwake : s = "内訳書" : t = ","
                Case genumReport.eMeisai : s = "明細書" : t = "第,号明細書"
                Case genumReport.eDaika1 : s = "代価表A" : t = "第,号代価表"
                Case genumReport.eDaika2 : s = "代価表B" : t = "第,号代価表"
                Case genumReport.eDaika3 : s = "代価表C" : t = "第,号代価表"
                Case genumReport.eDaika4 : s = "代価表D" : t = "第,号代価表"
                Case genumReport.eDaika5 : s = "代価表E" : t = "第,号代価表"
                Case genumReport.eOther : s = "他書類" : t = ","
            End Select
            sDocumentName(0, i) = s
            sDocumentName(1, i) = t
        Next
        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' CSVファイル変換
    ''' </summary>
    ''' <param name="sFileFullName">対象エクセルファイルフルパス</param>
    ''' <param name="sDbWorkPath">DBパス</param>
    ''' <param name="sDefPath">書式パス(省略可)</param>
    ''' <param name="lFlg">0x1:複数ブック自動選択フラグ</param>
    ''' <param name="frmParent">親フォーム(省略可 モーダル表示する時に必要)</param>
    ''' <returns>0(正常終了) 0以外：エラー</returns>
    Public Function CsvToMdb(ByVal sFileFullName As String, ByVal sDbWorkPath As String, ByVal sDefPath As String, ByVal lFlg As Integer, ByVal frmParent As Form) As Integer
        ' Follows the same setup and cleanup as XlsToMdb, but it uses the CSV definition list,
        ' knows only one format, and opens no workbooks: the importer reads sFileFullName itself.
        On Error Resume Next
        Dim classInst As Object
        Dim n As Integer
        Dim nReturnCode As Integer
        Dim nConvertFile() As Short
        Dim sDefId As String
        Dim sDocumentName(,) As String
        Dim sFileNames() As String, sSheetNames() As String
        Dim xlsBook() As C1XLBook = Nothing

        nReturnCode = 0
        mbCancel = False

        gbDebugMultiBookAutoSelect = ((lFlg And 1) > 0)
        gsXlsFileNameOriginal = sFileFullName
        Database.ConnectionPath = sDbWorkPath
        gfrmParent = frmParent
        gsAppPath = My.Application.Info.DirectoryPath
        Select Case Right(gsAppPath, 1)
            Case "\", "/"
            Case Else
                gsAppPath = gsAppPath & "\"
        End Select


        Call InitDefListCsv()        '//書式定義内容  初期化
        Call InitColName()            '//シート内容  初期化

        If sDefPath = "" Then
            Using OpenDefForm As New frmDefOpen            '//テスト用書式選択フォーム
                OpenDefForm.ShowDialog(frmParent)
                mbCancel = OpenDefForm.Cancel
                sDefId = OpenDefForm.DefId
                OpenDefForm.Close()
                OpenDefForm.Dispose()
            End Using

            If mbCancel Then Return CsvToMdb
        Else
            sDefId = sDefPath.Substring(0, 7)
            If sDefId = "" Then
                MsgBox("書式ファイルが存在しません")
                mbCancel = True
                Return CsvToMdb
            End If
        End If

        Call ProgressSub("CSVファイル変換の初期化中...", "1/4", 0)
        Database.Execute("DELETE * FROM PdfStreamTj WHERE 1;")
        Database.Execute("DELETE * FROM PdfStreamHead WHERE 1;")
        ReDim sDocumentName(1, 0)
        ReDim sFileNames(0)
        ReDim sSheetNames(0)
        ReDim nConvertFile(0)

        Call InitDocumentName(sDocumentName)

        gclsXls = Me

        '//書式定義毎の処理の初期化と、シート名の整合チェック
        Select Case sDefId
            Case "1010013"
                classInst = New cls1010013Csv
            Case Else
                ShowError()
                nReturnCode = 999
                classInst = Nothing
        End Select
        If nReturnCode = 0 Then
            Call gclsXls.ProgressSub("CSVファイル変換の初期化中...", "2/4", 10)
            ' Late bound as in XlsToMdb; the CSV importer must expose CsvToMdbInitType,
            ' GetDocumentNames and CsvToMdb.
            classInst.CsvToMdbInitType()

            '//変換対象のファイルリスト名と、対象シート名リストの取得
            classInst.GetDocumentNames(sDocumentName)

            '//ファイルの読み込み
            For n = 0 To UBound(nConvertFile)
                ' nConvertFile was ReDim'd to one element holding 0, so this condition is true and
                ' the importer runs once.
                If (nConvertFile(n) > -1) Then
                    ' Unlike the Excel path, the importer's result becomes the return code; a
                    ' nonzero value skips the no-header check below and is returned.
                    nReturnCode = classInst.CsvToMdb(sFileFullName)
                End If
            Next n

            Call gclsXls.ProgressSub("CSVファイル変換を終了中...", "4/4", 100)

            '//$Start-20120116
            '//ブックが複数ある場合、ヘッダ情報が登録された次に登録されたテーブル情報を1ページ目に登録する
            Call SetMdbStreamHeadCheckMultipleBook(sDocumentName)
            '//$End-20120116

        End If

        classInst = Nothing
        gclsXls = Nothing

        If nReturnCode = 0 Then
            '//$Start-20080409 書式が一致しなかった場合の対応
            If Database.ExecuteScalarNum("SELECT COUNT(ReportId) FROM PdfStreamHead WHERE LineNo>-1") = 0 Then
                MsgBox("書式ファイルで定義されている情報と一致しなかったため、" & vbNewLine & "変換できませんでした。", , "確認メッセージ")
            End If
            '//$End-20080409 書式が一致しなかった場合の対応
        End If

        CsvToMdb = nReturnCode

        If Err.Number Then CsvToMdb = Err.Number
        If Err.Number Then Err.Clear()
    End Function

End Class
