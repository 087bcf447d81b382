Imports Mono.Data.Sqlite

''' <summary>
''' Does the host program's part: creates the converter by its ProgId, prints its progress, converts
''' a workbook (or a .csv) into the work database and prints the PdfStreamHead rows it wrote.
''' Usage: Example BOOK WORKDB [FORMATID]; without a format id the format dialog opens.
''' </summary>
Module Program
    ''' <summary>
    ''' WithEvents routes Progress to mReporter_Progress. Main fills it from CreateObject, so the
    ''' object made from the ProgId has to convert to ProgressReporter or the assignment throws.
    ''' </summary>
    Private WithEvents mReporter As ExcelEstimateImport.ProgressReporter

    Function Main(ByVal args() As String) As Integer
        ' Exit code 2 marks a usage error; every path that finishes returns 0, whatever the
        ' converter returned.
        If args.Length < 2 Then
            Console.WriteLine("usage: Example BOOK WORKDB [FORMATID]")
            Return 2
        End If
        ' Absolute paths keep File.Exists and the connection string below pointing at the same
        ' file the converter was given.
        Dim sBook As String = IO.Path.GetFullPath(args(0))
        Dim sDb As String = IO.Path.GetFullPath(args(1))
        Dim sDefId As String = If(args.Length > 2, args(2), "")

        mReporter = CreateObject("clsXls_NET.clsXls")
        Dim nResult As Integer
        If sBook.EndsWith(".csv", StringComparison.OrdinalIgnoreCase) Then
            nResult = mReporter.CsvToMdb(sBook, sDb, sDefId, 0, Nothing)
        Else
            ' Flags 0 leaves bit 0 clear, so the multiple-book check shows its form rather than
            ' selecting on its own.
            nResult = mReporter.XlsToMdb(sBook, sDb, sDefId, 0, Nothing)
        End If
        Console.WriteLine("return value: " & nResult & If(mReporter.Cancel, " (cancelled)", ""))
        ' Opening a missing path would make SQLite create an empty file, and the query would then
        ' fail for want of the table.
        If Not IO.File.Exists(sDb) Then Return 0

        Using cn As New SqliteConnection("Data Source=" & sDb & ";Version=3;")
            cn.Open()
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT ReportId, ReportNo, LineNo, PageNo, Level0, Level1, Level2, Level3, hName, Spec, Unit, Quantity, UserCode, UserCodeReport FROM PdfStreamHead ORDER BY rowid"
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Dim sNames(reader.FieldCount - 1) As String
                    For n As Integer = 0 To reader.FieldCount - 1
                        sNames(n) = reader.GetName(n)
                    Next
                    Console.WriteLine(Join(sNames, vbTab))
                    Do While reader.Read()
                        Dim sValues(reader.FieldCount - 1) As String
                        For n As Integer = 0 To reader.FieldCount - 1
                            ' A CRLF inside a value becomes the two characters \n, so each record
                            ' stays on one tab-separated line; a NULL prints as an empty field.
                            sValues(n) = Convert.ToString(reader.GetValue(n)).Replace(vbCrLf, "\n")
                        Next
                        Console.WriteLine(Join(sValues, vbTab))
                    Loop
                End Using
            End Using
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' The ByRef parameters follow the event's signature; the handler only prints them.
    ''' </summary>
    Private Sub mReporter_Progress(ByRef sProc As String, ByRef sMsg As String, ByRef lPer As Integer) Handles mReporter.Progress
        Console.WriteLine("progress: " & sProc & " " & sMsg & " " & lPer & "%")
    End Sub
End Module
