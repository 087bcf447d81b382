' Stand-in for ComponentOne's C1.C1Excel library, which is not served: one sheet's cells, held in
' memory.

Public Class XLSheet
    Private ReadOnly mName As String
    Private ReadOnly mCells(,) As XLCell
    Private ReadOnly mRows As XLRangeCollection
    Private ReadOnly mColumns As XLRangeCollection

    Friend Sub New(name As String, rows As List(Of Object()))
        Dim columnCount As Integer = 0
        For Each values As Object() In rows
            columnCount = Math.Max(columnCount, values.Length)
        Next
        mName = name
        ReDim mCells(rows.Count - 1, columnCount - 1)
        For r As Integer = 0 To rows.Count - 1
            For c As Integer = 0 To rows(r).Length - 1
                mCells(r, c) = New XLCell With {.Value = rows(r)(c)}
            Next
        Next
        mRows = New XLRangeCollection(rows.Count)
        mColumns = New XLRangeCollection(columnCount)
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return mName
        End Get
    End Property

    Public ReadOnly Property Rows As XLRangeCollection
        Get
            Return mRows
        End Get
    End Property

    Public ReadOnly Property Columns As XLRangeCollection
        Get
            Return mColumns
        End Get
    End Property

    ''' <summary>The cell at row and column; outside the used range an empty cell that is not kept.</summary>
    Default Public ReadOnly Property Item(row As Integer, column As Integer) As XLCell
        Get
            If row < 0 OrElse column < 0 OrElse row >= mRows.Count OrElse column >= mColumns.Count Then
                Return New XLCell
            End If
            If mCells(row, column) Is Nothing Then mCells(row, column) = New XLCell
            Return mCells(row, column)
        End Get
    End Property
End Class

''' <summary>The used rows or columns of a sheet: only their count.</summary>
Public Class XLRangeCollection
    Private ReadOnly mCount As Integer

    Friend Sub New(count As Integer)
        mCount = count
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mCount
        End Get
    End Property
End Class
