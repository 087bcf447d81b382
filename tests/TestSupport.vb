Imports System.IO
Imports System.IO.Compression
Imports System.Security
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A workbook a test fills cell by cell and saves as .xlsx.</summary>
Friend Class Book
    ''' <summary>
    ''' Sheets keep the order they were added in. Each sheet is a sparse map from row to column to
    ''' value.
    ''' </summary>
    Private ReadOnly mSheets As New List(Of KeyValuePair(Of String, Dictionary(Of Integer, Dictionary(Of Integer, Object))))

    ''' <summary>Adds a sheet; the returned setter writes a value at row and column, both from 0.</summary>
    Public Function AddSheet(sName As String) As Action(Of Integer, Integer, Object)
        Dim rows As New Dictionary(Of Integer, Dictionary(Of Integer, Object))
        mSheets.Add(New KeyValuePair(Of String, Dictionary(Of Integer, Dictionary(Of Integer, Object)))(sName, rows))
        ' The setter closes over this sheet's map, so it keeps writing here after more sheets are
        ' added. Setting the same cell again overwrites its value.
        Return Sub(r, c, v)
                   If Not rows.ContainsKey(r) Then rows(r) = New Dictionary(Of Integer, Object)
                   rows(r)(c) = v
               End Sub
    End Function

    Public Sub Save(sPath As String)
        Const sMain As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Const sRel As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Const sPkg As String = "http://schemas.openxmlformats.org/package/2006/relationships"
        Dim sTypes As String = "", sSheets As String = "", sRels As String = ""
        ' File.Create replaces any existing file, and disposing the archive also closes that
        ' stream.
        Using zip As New ZipArchive(File.Create(sPath), ZipArchiveMode.Create)
            ' Sheet n, counting from 1, gets part sheetN.xml, sheetId n and relationship rIdN.
            For n As Integer = 1 To mSheets.Count
                sTypes &= "<Override PartName=""/xl/worksheets/sheet" & n & ".xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/>"
                sSheets &= "<sheet name=""" & SecurityElement.Escape(mSheets(n - 1).Key) & """ sheetId=""" & n & """ r:id=""rId" & n & """/>"
                sRels &= "<Relationship Id=""rId" & n & """ Type=""" & sRel & "/worksheet"" Target=""worksheets/sheet" & n & ".xml""/>"
                Dim sRows As New Text.StringBuilder
                ' Rows and cells are written in ascending order. The 0-based row becomes 1-based,
                ' so r=0 is row 1.
                For Each r As Integer In mSheets(n - 1).Value.Keys.OrderBy(Function(k) k)
                    sRows.Append("<row r=""" & (r + 1) & """>")
                    For Each c As KeyValuePair(Of Integer, Object) In mSheets(n - 1).Value(r).OrderBy(Function(k) k.Key)
                        Dim sRef As String = ColumnName(c.Key) & (r + 1)
                        ' Strings are written inline, so no shared-strings part is needed.
                        ' xml:space="preserve" keeps leading spaces such as those in "        計".
                        If TypeOf c.Value Is String Then
                            sRows.Append("<c r=""" & sRef & """ t=""inlineStr""><is><t xml:space=""preserve"">" & SecurityElement.Escape(c.Value) & "</t></is></c>")
                        Else
                            ' Invariant culture keeps "." as the decimal point whatever the
                            ' current culture.
                            sRows.Append("<c r=""" & sRef & """><v>" & Convert.ToString(c.Value, Globalization.CultureInfo.InvariantCulture) & "</v></c>")
                        End If
                    Next
                    sRows.Append("</row>")
                Next
                Entry(zip, "xl/worksheets/sheet" & n & ".xml", "<worksheet xmlns=""" & sMain & """><sheetData>" & sRows.ToString() & "</sheetData></worksheet>")
            Next
            ' These parts come after the loop because the loop builds their sheet lists.
            Entry(zip, "[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/>" & sTypes & "</Types>")
            Entry(zip, "_rels/.rels", "<Relationships xmlns=""" & sPkg & """><Relationship Id=""rId1"" Type=""" & sRel & "/officeDocument"" Target=""xl/workbook.xml""/></Relationships>")
            Entry(zip, "xl/workbook.xml", "<workbook xmlns=""" & sMain & """ xmlns:r=""" & sRel & """><sheets>" & sSheets & "</sheets></workbook>")
            Entry(zip, "xl/_rels/workbook.xml.rels", "<Relationships xmlns=""" & sPkg & """>" & sRels & "</Relationships>")
        End Using
    End Sub

    Private Shared Function ColumnName(c As Integer) As String
        ' Columns use bijective base 26: 0 → A, 25 → Z, and 26 → "A" (for 26\26-1 = 0) followed by
        ' "A" (for 26 Mod 26 = 0), giving AA. 27 gives AB.
        Return If(c >= 26, ColumnName(c \ 26 - 1), "") & ChrW(AscW("A"c) + c Mod 26)
    End Function

    Private Shared Sub Entry(zip As ZipArchive, sName As String, sXml As String)
        ' The UTF-8 encoding without a BOM means the XML declaration is the first thing in each
        ' part.
        Using w As New StreamWriter(zip.CreateEntry(sName).Open(), New Text.UTF8Encoding(False))
            w.Write("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & sXml)
        End Using
    End Sub
End Class

''' <summary>Runs conversions as the host does and reads back what they wrote.</summary>
Public MustInherit Class ConversionTest
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own uniquely named folder, so the files of one test never meet
    ''' another's.
    ''' </summary>
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "eei-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly WorkDb As String
    Protected ReadOnly Reporter As New ProgressReporter

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        ' Only the path is set here. The database file itself is left for the conversion to
        ' create.
        WorkDb = Path.Combine(Folder, "work.db")
    End Sub

    ''' <summary>Saves book as sName in the test's folder and converts it with format id sDefId.</summary>
    Friend Function Convert(book As Book, sName As String, sDefId As String, Optional lFlg As Integer = 0) As Integer
        ' A book saved under a name already used in this folder replaces the earlier file.
        Dim sPath As String = Path.Combine(Folder, sName)
        book.Save(sPath)
        Return Reporter.XlsToMdb(sPath, WorkDb, sDefId, lFlg, Nothing)
    End Function

    ''' <summary>The PdfStreamHead rows that match sWhere, in the order they were written.</summary>
    Protected Function Rows(Optional sWhere As String = "LineNo>-1") As DataRow()
        Dim dt As New DataTable
        Using cn As New SqliteConnection("Data Source=" & WorkDb & ";Version=3;")
            ' The sWhere text is inserted into the query as given. Ordering by rowid returns the
            ' rows in the order they were inserted.
            Using adapter As New SqliteDataAdapter("SELECT * FROM PdfStreamHead WHERE " & sWhere & " ORDER BY rowid", cn)
                adapter.Fill(dt)
            End Using
        End Using
        ' Select() with no filter returns every filled row in table order.
        Return dt.Select()
    End Function

    ''' <summary>The row's ReportId, ReportNo, LineNo and PageNo as "r/n/l/p".</summary>
    Protected Shared Function Key(dr As DataRow) As String
        Return dr("ReportId") & "/" & dr("ReportNo") & "/" & dr("LineNo") & "/" & dr("PageNo")
    End Function

    ''' <summary>The key, then the named columns' values, joined with "|".</summary>
    Protected Shared Function Shown(dr As DataRow, ParamArray sColumns() As String) As String
        ' CRLF inside a value becomes the two characters \n, so each row compares as a single
        ' line.
        Return Key(dr) & String.Concat(sColumns.Select(Function(c) "|" & Microsoft.VisualBasic.Replace(System.Convert.ToString(dr(c)), vbCrLf, "\n")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes the saved books and the work database along with the
        ' folder.
        Directory.Delete(Folder, True)
    End Sub
End Class
