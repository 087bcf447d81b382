Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Converts a CSV file (format id 1010013) in which each record is one PdfStreamHead row: ReportId,
''' ReportNo, LineNo, PageNo, then the values of gsColName(18) to gsColName(39) in that order.
''' </summary>
Public Class cls1010013Csv

    Public Sub GetDocumentNames(ByRef sDocumentNames(,) As String)
        On Error Resume Next

        sDocumentNames(0, 4) = "内訳書"
        sDocumentNames(0, 6) = "代価表"
        sDocumentNames(1, 6) = "第,号代価表"
    End Sub

    Public Function CsvToMdbInitType() As Integer
        On Error Resume Next

        Database.AddNew("PdfStreamHead")
        Database.AddData("ReportId", genumReport.eDaika1)
        Database.AddData("ReportNo", -1)
        Database.AddData("LineNo", -1)
        Database.AddData("PageNo", -1)
        Database.AddData("Level3", "UserCodeFormat")
        Database.AddData("hName", "第,号代価表")
        Database.AddUpdate()
    End Function

    Public Function CsvToMdb(ByVal sFileFullName As String) As Integer
        On Error Resume Next

        Dim n As Integer, l As Integer
        Dim sFields() As String
        Dim sData(40) As String
        Dim sRecords As New List(Of String())

        gclsXls.ProgressSub("CSVファイルを読込中...", "3/4", 10)

        Using parser As New TextFieldParser(sFileFullName)
            parser.TextFieldType = FieldType.Delimited
            parser.SetDelimiters(",")
            parser.HasFieldsEnclosedInQuotes = True
            Do While Not parser.EndOfData
                sRecords.Add(parser.ReadFields())
            Loop
        End Using
        ' ProgressSub below clears Err, so a record that could not be read is returned from here.
        CsvToMdb = Err.Number

        For n = 0 To sRecords.Count - 1
            sFields = sRecords(n)
            ReDim Preserve sFields(genumCol.eLast - genumCol.eMusi + 4)
            For l = genumCol.eMusi To genumCol.eLast
                sData(l) = sFields(l - genumCol.eMusi + 4)
            Next
            Call SaveDBLineData(CInt(ThatsNullNum(sFields(0))), CInt(ThatsNullNum(sFields(1))), CInt(ThatsNullNum(sFields(2))), CInt(ThatsNullNum(sFields(3))), sData)
            gclsXls.ProgressSub("CSVファイルを読込中...", "3/4", 10 + Int((n + 1) / sRecords.Count * 80))
        Next

        If Err.Number <> 0 Then CsvToMdb = Err.Number
        If Err.Number <> 0 Then ShowError()
        If Err.Number <> 0 Then Err.Clear()
    End Function

End Class
