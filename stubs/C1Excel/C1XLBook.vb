' Stand-in for ComponentOne's C1.C1Excel library, which is not served: only the members this
' project calls. Load hands on to ExcelDataReader, which reads .xls and .xlsx, and keeps the
' cells in memory.
Imports System.IO
Imports ExcelDataReader

''' <summary>A workbook read into memory.</summary>
Public Class C1XLBook
    Implements IDisposable

    Private ReadOnly mSheets As New XLSheetCollection

    Public ReadOnly Property Sheets As XLSheetCollection
        Get
            Return mSheets
        End Get
    End Property

    ''' <summary>Reads every sheet of the .xls or .xlsx file at path.</summary>
    Public Sub Load(path As String)
        mSheets.Clear()
        Using stream As FileStream = File.Open(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim rows As New List(Of Object())
                    Do While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        For c As Integer = 0 To reader.FieldCount - 1
                            values(c) = reader.GetValue(c)
                        Next
                        rows.Add(values)
                    Loop
                    mSheets.Add(New XLSheet(reader.Name, rows))
                Loop While reader.NextResult()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mSheets.Clear()
    End Sub
End Class
