Imports System.Text.RegularExpressions
Imports C1.C1Excel

''' <summary>
''' The values, globals and helpers that ProgressReporter and the converter classes share.
''' </summary>
Friend Module Common

    ''' <summary>The kinds of report a PdfStreamHead row belongs to (its ReportId).</summary>
    Public Enum genumReport
        eInfo = 1
        eCover = 2
        eKutiwake = 3
        eUtiwake = 4
        eMeisai = 5
        eDaika1 = 6
        eDaika2 = 7
        eDaika3 = 8
        eDaika4 = 9
        eDaika5 = 10
        eOther = 11
    End Enum

    ''' <summary>Indexes of the PdfStreamHead value columns named in gsColName.</summary>
    Public Enum genumCol
        eMusi = 18
        eUnit = 26
        eLast = 39
    End Enum

    ''' <summary>The reporter running a conversion; converters report progress through it.</summary>
    Public gclsXls As ProgressReporter
    Public gbStaffMode As Boolean
    Public gsMLAppPath As String = ""
    ''' <summary>Bit 0 of XlsToMdb's flags: the multiple-book check selects without its form.</summary>
    Public gbDebugMultiBookAutoSelect As Boolean
    Public gsXlsFileNameOriginal As String = ""
    ''' <summary>The books a conversion looked for, one per name the converter lists.</summary>
    Public gsXlsFileNames() As String
    Public gfrmParent As Form
    Public gsAppPath As String = ""
    ''' <summary>PdfStreamHead's value column names, indexed 18 to 39 by genumCol.</summary>
    Public gsColName() As String
    ''' <summary>The format definition ids frmDefOpen offers.</summary>
    Public gsDefList() As String
    Public ReadOnly Database As New WorkDatabase

    Public Sub InitColName()
        ReDim gsColName(genumCol.eLast)
        gsColName(18) = "AdjustRate"        '工程調整率
        gsColName(19) = "CycleFlag"         '工種サイクルフラグ
        gsColName(20) = "Level0"
        gsColName(21) = "Level1"
        gsColName(22) = "Level2"
        gsColName(23) = "Level3"
        gsColName(24) = "hName"             '名称
        gsColName(25) = "Spec"              '規格・摘要
        gsColName(26) = "Unit"              '単位
        gsColName(27) = "Quantity"          '数量
        gsColName(28) = "EstimateQuantity"  '見積数量
        gsColName(29) = "Edge"              '刃先
        gsColName(30) = "Quantity2"         '数量
        gsColName(31) = "UnitPrice"         '単価
        gsColName(32) = "Amount"            '金額
        gsColName(33) = "UserCode"          '施工番号
        gsColName(34) = "UserCodeReport"    '作成区分
        gsColName(35) = "Remarks"           '備考
        gsColName(36) = "Reserve1"
        gsColName(37) = "Reserve2"
        gsColName(38) = "Reserve3"
        gsColName(39) = "Reserve4"
    End Sub

    ''' <summary>The ids XlsToMdb converts.</summary>
    Public Sub InitDefList()
        gsDefList = New String() {"9082191", "9270009", "9271401", "9271402", "9271405", "9330001", "9440001", "9440002"}
    End Sub

    ''' <summary>The ids CsvToMdb converts.</summary>
    Public Sub InitDefListCsv()
        gsDefList = New String() {"1010013"}
    End Sub

    ''' <summary>"" for Nothing or DBNull, else the value as text.</summary>
    Public Function ThatsNull(ByVal vValue As Object) As String
        If vValue Is Nothing OrElse IsDBNull(vValue) Then Return ""
        Return CStr(vValue)
    End Function

    ''' <summary>The value as a number, 0 when it is empty or not a number.</summary>
    Public Function ThatsNullNum(ByVal vValue As Object) As Double
        If IsNumeric(vValue) Then Return CDbl(vValue)
        Return 0
    End Function

    ''' <summary>The first number written in a text, in half-width digits: "第12号内訳書" gives "12", "" when none.</summary>
    Public Function GetNumInText(ByVal sText As String) As String
        Dim cDigits() As Char = Regex.Match(ThatsNull(sText), "[0-9０-９]+(\.[0-9０-９]+)?").Value.ToCharArray()
        For n As Integer = 0 To UBound(cDigits)
            If cDigits(n) >= "０"c AndAlso cDigits(n) <= "９"c Then cDigits(n) = ChrW(AscW(cDigits(n)) - AscW("０"c) + AscW("0"c))
        Next
        Return New String(cDigits)
    End Function

    ''' <summary>A quantity's text as a plain number: "1,234.5" gives "1234.5".</summary>
    Public Function GetNumericString(ByVal sText As String) As String
        Return Replace(Trim(ThatsNull(sText)), ",", "")
    End Function

    ''' <summary>Runs of spaces become one.</summary>
    Public Function DeleteDoubleSpace(ByVal sText As String) As String
        sText = ThatsNull(sText)
        Do While InStr(sText, "  ") > 0
            sText = Replace(sText, "  ", " ")
        Loop
        Return sText
    End Function

    ''' <summary>Writes one PdfStreamHead row: the unit as it is, the other values trimmed and with single spaces.</summary>
    Public Sub SaveDBLineData(ByVal eReport As genumReport, ByVal lReportNo As Integer, ByVal lLineNo As Integer, ByVal lPageNo As Integer, ByRef sData() As String)
        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", eReport)
        Database.AddData("ReportNo", lReportNo)
        Database.AddData("LineNo", lLineNo)
        Database.AddData("PageNo", lPageNo)
        For l As Integer = genumCol.eMusi To genumCol.eLast
            If l = genumCol.eUnit Then
                Database.AddData(gsColName(l), sData(l))
            Else
                Database.AddData(gsColName(l), DeleteDoubleSpace(Trim(sData(l))))
            End If
        Next
        Database.AddUpdate()
    End Sub

    ''' <summary>Replaces the character with code point lCode by sText in every cell of the sheet.</summary>
    Public Sub ReplaceNotReadUnicode(ByVal xlsSheet As XLSheet, ByVal lCode As Integer, ByVal sText As String)
        Dim sChar As String = ChrW(lCode)
        For r As Integer = 0 To xlsSheet.Rows.Count - 1
            For c As Integer = 0 To xlsSheet.Columns.Count - 1
                If InStr(xlsSheet(r, c).Text, sChar) > 0 Then xlsSheet(r, c).Value = Replace(xlsSheet(r, c).Text, sChar, sText)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets the un-entered upper item of a report's lines: a line whose Level3 is empty takes the
    ''' hName of its header row (LineNo 0) of the same ReportNo.
    ''' </summary>
    Public Sub SetMdbStreamHeadUpperStand(ByVal eReport As genumReport)
        Const sHeader As String = "FROM PdfStreamHead h WHERE h.ReportId=PdfStreamHead.ReportId AND h.ReportNo=PdfStreamHead.ReportNo AND h.LineNo=0"
        Database.Execute("UPDATE PdfStreamHead SET Level3=(SELECT h.hName " & sHeader & " LIMIT 1) " & _
                         "WHERE ReportId=@p0 AND LineNo>0 AND IFNULL(Level3,'')='' AND EXISTS (SELECT 1 " & sHeader & ")", CInt(eReport))
    End Sub

    ''' <summary>Loads the book at sPath; returns 0, or the error number.</summary>
    Public Function OpenXlsBook(ByVal sPath As String, ByRef xlsBook As C1XLBook) As Integer
        On Error Resume Next
        xlsBook = New C1XLBook
        xlsBook.Load(sPath)
        OpenXlsBook = Err.Number
        If Err.Number Then Err.Clear()
    End Function

    ''' <summary>The path itself; one longer than 259 characters is copied to a short name in the temp folder, whose path is returned.</summary>
    Public Function CheckFileNameLength(ByVal sPath As String) As String
        If Len(sPath) <= 259 Then Return sPath
        Dim sShort As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & IO.Path.GetExtension(sPath))
        FileCopy(sPath, sShort)
        Return sShort
    End Function

    ''' <summary>Shows Err's number and description while staff mode is on.</summary>
    Public Sub ShowError()
        If gbStaffMode Then MsgBox(Err.Number & " : " & Err.Description, MsgBoxStyle.Critical)
    End Sub

End Module
